' Writes the service's log lines. WriteLog appends to the batch log file it is given, and
' WriteServiceLog to the service's own log file in LogFolderPath, each line stamped with the
' date and time.
Imports System.Configuration
Imports System.IO

Public Class Logger

    Public Shared Sub WriteLog(ByVal strFileName As String, ByVal strMessage As String)
        File.AppendAllText(strFileName, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strMessage & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' OnStart writes here before RunNLS creates LogFolderPath, so the folder is made when missing.
    ''' </summary>
    Public Shared Sub WriteServiceLog(ByVal strMessage As String)
        Dim strLogFolderPath As String = ConfigurationManager.AppSettings("LogFolderPath")
        Directory.CreateDirectory(strLogFolderPath)
        WriteLog(strLogFolderPath & "ServiceLog.txt", strMessage)
    End Sub

End Class
