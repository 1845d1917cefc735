' Runs the service's batch job. OnStart sets up a timer from the TimerInterval setting and runs
' one batch at once, and each Elapsed tick runs another. RunNLS finds the current day's source
' file and calls NLSData steps in a fixed chain: truncate, upload, XML export, SHA-256 file, zip,
' PGP encryption, archive and copy. A step runs only while IsError is still False. Output goes
' into a folder tree under TargetFolderPath with XML, ZIP and PGP subfolders named by a
' yyyyMMddHHmmss stamp, and the shared NLSData.IsProcess flag is checked before a batch begins.
Imports System.Configuration
Imports System.IO


Public Class NlsService

    ''' <summary>
    ''' TimerInterval is read in minutes: a setting of 5 becomes 5 * 1000 * 60 = 300000 ms. The
    ''' first batch runs on a thread-pool thread, so the service finishes starting without waiting
    ''' for that batch.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim timerinterval As Integer = CInt(ConfigurationManager.AppSettings("TimerInterval"))
        timerinterval = (timerinterval * 1000) * 60
        Logger.WriteServiceLog("StartOfService")
        Dim Timer1 As New System.Timers.Timer
        Timer1.Enabled = True
        Timer1.Interval = timerinterval

        ' Timer1_Elapsed takes no parameters, and VB's relaxed delegate conversion still lets it
        ' handle Elapsed. System.Timers.Timer raises Elapsed on a thread-pool thread, so a tick
        ' can arrive while a batch is still running.
        AddHandler Timer1.Elapsed, AddressOf Timer1_Elapsed
        Threading.Tasks.Task.Run(AddressOf Timer1_Elapsed)
    End Sub
    ''' <summary>
    ''' Builds the expected path by plain concatenation, so SourceFolderPath must end with a
    ''' separator. The name is the fixed prefix, then the GetDateStamp day stamp, then the
    ''' SourceFileExtension setting. A missing file is only logged; the path is returned anyway and
    ''' RunNLS's Exists check decides.
    ''' </summary>
    Private Function GetSourceFileName(ByVal strSourceFolderPath As String) As String
        Dim strFileExtension As String = ConfigurationManager.AppSettings("SourceFileExtension")
        Dim sourceFileName As String = strSourceFolderPath & "NLS_Vantage - Vantage_NLS_" & GetDateStamp() & strFileExtension
        If File.Exists(sourceFileName) = False Then
            Logger.WriteServiceLog("GetSourceFileName:: File not available, File Name should be:" & sourceFileName)
        End If
        Return sourceFileName
    End Function
    ''' <summary>
    ''' Walks the files in the order GetFiles returns them and keeps the full path of the first
    ''' whose name passes ValidateSourceFileName. It returns an empty string when the folder is
    ''' missing, when nothing matches or when listing fails.
    ''' </summary>
    Private Function SearchSourceFile(ByVal strFolderPath As String) As String
        Dim Response As String = String.Empty
        Dim di = New DirectoryInfo(strFolderPath)

        If di.Exists = True Then

            Try

                Dim FileColln() As FileInfo = di.GetFiles

                For fntr As Integer = 0 To FileColln.Length - 1
                    If ValidateSourceFileName(FileColln(fntr).Name) = True Then
                        Response = FileColln(fntr).FullName
                        Exit For
                    Else
                        Response = String.Empty
                    End If
                Next
            Catch ex As Exception
                Logger.WriteServiceLog("GetSourceFileName:Error: " & ex.Message.ToString & Now())
            End Try


        End If
        Logger.WriteServiceLog("GetSourceFileName: " & Response)
        Return Response
    End Function
    ''' <summary>
    ''' Compares the bare file name, ignoring case, with the name GetSourceFileName would build for
    ''' today. Every comparison is logged, including non-matches.
    ''' </summary>
    Private Function ValidateSourceFileName(ByVal strFileName As String) As Boolean
        Dim Flag As Boolean = False
        Dim strFileExtension As String = ConfigurationManager.AppSettings("SourceFileExtension")
        Dim sourceFileName As String = "NLS_Vantage - Vantage_NLS_" & GetDateStamp() & strFileExtension
        If sourceFileName.ToLower = strFileName.ToLower Then
            Flag = True
        End If
        Logger.WriteServiceLog("Available File Name:" & strFileName & "| File Name should be:" & sourceFileName & "Flag:" & Flag)
        Return Flag
    End Function
    ''' <summary>
    ''' Removes separators from the culture-formatted current time and turns AM/PM into 0/1. With a
    ''' format such as "2:07:09 PM", the time part becomes "20709" followed by "1". The exact digits
    ''' depend on the machine's date format.
    ''' </summary>
    Private Function GetBatchID() As String
        Return (Date.Now.ToString().Replace("/", "").Replace(":", "").Replace("-", "").Replace(" ", "").Replace("AM", "0").Replace("PM", "1"))
    End Function
    ''' <summary>
    ''' Does nothing unless IsProcess is False. The flag is set True only once the source file is
    ''' known to exist. From that point it is cleared on both the normal path and the Catch.
    ''' </summary>
    Private Sub RunNLS()

        If (NLSData.IsProcess = False) Then

            Dim IsError As Boolean = False
            Dim ErrorMessage As String = String.Empty
            Dim BatchID As String = String.Empty
            Dim CopyFilePath = String.Empty
            Dim fileErrorPathName = String.Empty


            Dim SourceFolderPath = ConfigurationManager.AppSettings("SourceFolderPath")
            Dim SourceFileName = ConfigurationManager.AppSettings("SourceFileName")
            Dim LogFolderPath As String = ConfigurationManager.AppSettings("LogFolderPath")

            Dim ArchiveFolderPath As String

            ' The log folder is created first because LogFilePath is built inside it by
            ' concatenation, which means LogFolderPath needs a trailing separator.
            Dim di = New DirectoryInfo(LogFolderPath)
            If (di.Exists = False) Then
                di.Create()
            End If
            Dim LogFilePath As String = String.Empty
            Logger.WriteServiceLog("GetSourceFolderPath" & SourceFolderPath)

            ' A missing SourceFolderPath key gives Nothing, which skips the whole batch and only
            ' writes the service log.
            If Not SourceFolderPath Is Nothing Then

                Dim dinfo = New DirectoryInfo(SourceFolderPath)
                If (dinfo.Exists = True) Then

                    ' In VB, Nothing = "" is True, so a missing SourceFileName key and an empty
                    ' one both fall back to today's built name. A configured value is used as a
                    ' full path unchanged.
                    If SourceFileName = "" Then
                        SourceFileName = GetSourceFileName(SourceFolderPath)
                    End If

                    Dim fInfo = New FileInfo(SourceFileName)
                   
                    If fInfo.Exists = True Then
                        Try
                            NLSData.IsProcess = True
                            '----------------------------------------------------
                            BatchID = GetBatchID()

                            LogFilePath = LogFolderPath + BatchID + ".txt"
                            Logger.WriteServiceLog("StartOfBatch::BatchID: " & BatchID)
                            Logger.WriteLog(LogFilePath, "-------------------StartOfBatch:" & BatchID & "-------------------")


                            '----------------------------------------------------
                            Logger.WriteLog(LogFilePath, "StartOfNLSData.TruncateData()")
                            ' TruncateData runs before Upload; if it leaves IsError set, every
                            ' later step is skipped through Finish.
                            NLSData.TruncateData(LogFilePath, IsError, ErrorMessage)
                            Logger.WriteLog(LogFilePath, "EndOfNLSData.TruncateData()")

                            If (IsError = False) Then
                                Logger.WriteLog(LogFilePath, "StartOfNLSData.Upload()")
                                NLSData.Upload(LogFilePath, fInfo.FullName, IsError, ErrorMessage)
                                Logger.WriteLog(LogFilePath, "EndOfNLSData.Upload()")
                            Else
                                GoTo Finish
                            End If
                            '-----------------------------------------------------------------
                            Dim strTargetFolderPath = ConfigurationManager.AppSettings("TargetFolderPath")
                            Dim strTimeStampFolderName = ConfigurationManager.AppSettings("TimeStampFolderName")
                            ' The batch folder joins TargetFolderPath, TimeStampFolderName and a
                            ' yyyyMMddHHmmss stamp with no separator, so TargetFolderPath must end
                            ' with one. The XML, ZIP and PGP subfolders below reuse the prefix,
                            ' and each calls GetDateTimeStamp again.
                            Dim strTargetDatePath = strTargetFolderPath & strTimeStampFolderName & GetDateTimeStamp()

            If (Directory.Exists(strTargetDatePath) = False) Then
                Directory.CreateDirectory(strTargetDatePath)
                Logger.WriteLog(LogFilePath, "CreateTargetDirectory" & strTargetDatePath)
            End If
            ' These paths mix "/" with the configured Windows separators, and Windows file APIs
            ' accept both.
            Dim strTargetXMLFolderPath = strTargetDatePath + "/XML/" & strTimeStampFolderName & GetDateTimeStamp()
            If (Directory.Exists(strTargetXMLFolderPath) = False) Then
                Directory.CreateDirectory(strTargetXMLFolderPath)
                Logger.WriteLog(LogFilePath, "CreateTargetXMLDirectory" & strTargetXMLFolderPath)
            End If
            Dim XmlFilePathName As String = strTargetXMLFolderPath + "/" + strTimeStampFolderName + GetDateTimeStamp() + ".xml"
            Logger.WriteLog(LogFilePath, "XmlSaveFilePathName" & XmlFilePathName)
            '----------------------------------------------------
            If (IsError = False) Then
                Logger.WriteLog(LogFilePath, "StartOfNLSData.ExportNLSXMLData()")
                NLSData.ExportNLSData(LogFilePath, XmlFilePathName, IsError, ErrorMessage)
                Logger.WriteLog(LogFilePath, "EndOfNLSData.ExportNLSXMLData()")
            Else
                GoTo Finish
            End If
            '------------------------------------------------------------
            Dim Sha256sumFileNameExtension = ConfigurationManager.AppSettings("Sha256sumFileNameExtension")
            ' Sha256sumFileNameExtension supplies the whole suffix, including any dot. The
            ' checksum file sits in the same folder as the XML, and the zip step is given that
            ' whole folder rather than a single file.
            Dim strSha256sumFilePathName As String = strTargetXMLFolderPath + "/" + strTimeStampFolderName + GetDateTimeStamp() + Sha256sumFileNameExtension
            Logger.WriteLog(LogFilePath, "Sha256SumSaveFilePathName" & strSha256sumFilePathName)
            '----------------------------------------------------
            If (IsError = False) Then
                Logger.WriteLog(LogFilePath, "StartOfNLSData.Sha256SumFileCreation()")
                NLSData.GenerateSha256SumFile(LogFilePath, XmlFilePathName, strSha256sumFilePathName, IsError, ErrorMessage)
                Logger.WriteLog(LogFilePath, "EndOfNLSData.Sha256SumFileCreation()")
            Else
                GoTo Finish
            End If
            '-----------------------------------------------------------------
            Dim strTargetZipFolderPath = strTargetDatePath + "/ZIP/" & strTimeStampFolderName & GetDateTimeStamp()
            If (Directory.Exists(strTargetZipFolderPath) = False) Then
                Directory.CreateDirectory(strTargetZipFolderPath)
                Logger.WriteLog(LogFilePath, "CreateTargetZipDirectory" & strTargetZipFolderPath)
            End If

            Dim strZipFilePathName As String = strTargetZipFolderPath + "/" + strTimeStampFolderName + GetDateTimeStamp() + ".zip"
            Logger.WriteLog(LogFilePath, "ZipFilePathName" & strZipFilePathName)

            '----------------------------------------------------
            If (IsError = False) Then
                Logger.WriteLog(LogFilePath, "StartOfNLSData.ZipFileCreation()")
                NLSData.GenerateZipFile(LogFilePath, strTargetXMLFolderPath, strZipFilePathName, IsError, ErrorMessage)
                Logger.WriteLog(LogFilePath, "EndOfNLSData.ZipFileCreation()")
            Else
                GoTo Finish
            End If
            '------------------------------------------------------------------
            Dim strTargetPGPFolderPath = strTargetDatePath + "/PGP/" & strTimeStampFolderName & GetDateTimeStamp()
            If (Directory.Exists(strTargetPGPFolderPath) = False) Then
                Directory.CreateDirectory(strTargetPGPFolderPath)
                Logger.WriteLog(LogFilePath, "CreateTargePGPDirectory" & strTargetPGPFolderPath)
            End If
            Dim EncryptedFileNameExtension = ConfigurationManager.AppSettings("EncryptedFileNameExtension")
            ' The zip file, not the XML, is what gets encrypted. EncryptedFileNameExtension
            ' supplies the full suffix in the same way as the checksum extension.
            Dim strPGPFilePathName As String = strTargetPGPFolderPath + "/" + strTimeStampFolderName + GetDateTimeStamp() + EncryptedFileNameExtension
            Logger.WriteLog(LogFilePath, "PgpFilePathName" & strPGPFilePathName)
            '----------------------------------------------------
            If (IsError = False) Then
                Logger.WriteLog(LogFilePath, "StartOfNLSData.EncryptFile()")
                NLSData.EncryptFile(LogFilePath, strZipFilePathName, strPGPFilePathName, IsError, ErrorMessage)
                Logger.WriteLog(LogFilePath, "EndOfNLSData.EncryptFile()")
            Else
                GoTo Finish
            End If
            '---------------------------------------------------------------------------
            ArchiveFolderPath = ConfigurationManager.AppSettings("ArchiveFolderPath")
            If (Directory.Exists(ArchiveFolderPath) = False) Then
                Directory.CreateDirectory(ArchiveFolderPath)
                Logger.WriteLog(LogFilePath, "strArchivedFolderPath" & ArchiveFolderPath)
            End If
            '----------------------------------------------------
            If (IsError = False) Then
                Logger.WriteLog(LogFilePath, "StartOfNLSData.MoveSourceFileToArchive()")
                ' Archiving runs only after encryption reported no error, and the source keeps its
                ' original name (fInfo.Name) inside ArchiveFolderPath.
                NLSData.MoveSourceFileToArchive(LogFilePath, fInfo.FullName, ArchiveFolderPath, fInfo.Name, IsError, ErrorMessage)
                Logger.WriteLog(LogFilePath, "EndOfNLSData.MoveSourceFileToArchive()")
            Else
                GoTo Finish
            End If
            '----------------------------------------------------
            If (IsError = False) Then
                Logger.WriteLog(LogFilePath, "StartOfNLSData.CopyPGPFile()")
                ' The copy target is PGPCopyFileFolderPath plus the encrypted file's name.
                ' CopyFilePath stays empty when this block is skipped, and that empty value is
                ' what LogTable records.
                CopyFilePath = ConfigurationManager.AppSettings("PGPCopyFileFolderPath")
                Dim Pgpfileinfo As FileInfo = New FileInfo(strPGPFilePathName)
                CopyFilePath = CopyFilePath + Pgpfileinfo.Name
                NLSData.CopyPGPFile(LogFilePath, strPGPFilePathName, CopyFilePath, IsError, ErrorMessage)
                Logger.WriteLog(LogFilePath, "EndOfNLSData.CopyPGPFile()")
            End If
' Reached either by falling through or by GoTo from a failed step. On error the source, unless
' already archived, goes to ErrorFolderPath under its own name, and that path is kept for LogTable.
Finish:
                            '--------------------------------------------------------
                            If IsError = True AndAlso File.Exists(fInfo.FullName) Then
                                fileErrorPathName = ConfigurationManager.AppSettings("ErrorFolderPath")
                                fileErrorPathName = fileErrorPathName + fInfo.Name
                                NLSData.MoveSourceFileToErrorFolder(LogFilePath, fInfo.FullName, fileErrorPathName, IsError, ErrorMessage)
                            End If
                            NLSData.IsProcess = False
                            '----------------------------------------------------
                            Logger.WriteServiceLog("EndOfBatch::BatchID: " & BatchID)
                        Catch ex As Exception
                            ' An exception thrown inside the Try skips Finish's error-folder move
                            ' and the EndOfBatch service line, but the batch is logged as failed and
                            ' IsProcess is still cleared so the next tick can run.
                            Logger.WriteServiceLog("Exception" & ex.Message.ToString & " Write On " & Now())
                            Logger.WriteServiceLog("Exception:" & ex.StackTrace.ToString)
                            IsError = True
                            NLSData.IsProcess = False
                        End Try
                        '----------------------------------------------------
                        NLSData.LogTable(LogFilePath, BatchID, fInfo.FullName, CopyFilePath, fileErrorPathName, LogFilePath, IsError, ErrorMessage)
                        Logger.WriteLog(LogFilePath, "Log Saved in Table for Batch:" & BatchID & "-------------------")
                        Logger.WriteLog(LogFilePath, "-------------------EndOfBatch:" & BatchID & "-------------------")
                        '----------------------------------------------------
                    Else
                        Logger.WriteServiceLog("SourceFilePathName:" & SourceFolderPath & " / FileName not available as per given format(NLS_Vantage - Vantage_NLS_DDMMYYYY.xlsx).")
                        Logger.WriteServiceLog("FileNotAvailableToProcess")
                        NLSData.IsProcess = False
                    End If
                Else
                    Logger.WriteServiceLog("SourceFolderPath:" & SourceFolderPath)
                    Logger.WriteServiceLog("SourceFolderNotAvailableToProcess")
                    NLSData.IsProcess = False

                End If
            Else
                Logger.WriteServiceLog("SourceFolderPath---is not avaialable")
            End If

        Else
            Logger.WriteServiceLog("NLSDataIsInProcess---Batch Is Already Running")
        End If

    End Sub
    ''' <summary>
    ''' Each part is zero-padded to two digits by hand, giving yyyyMMddHHmmss. For day 5 of month 3
    ''' at 9:07:05, the year is followed by "0305090705".
    ''' </summary>
    Private Shared Function GetDateTimeStamp() As String
        Dim datestring As String = String.Empty
        Dim dtNow As DateTime = DateTime.Now
        Dim yearstring As String = dtNow.Year.ToString()
        Dim monthstring As String = IIf(dtNow.Month.ToString().Length = 1, "0" & dtNow.Month.ToString(), dtNow.Month.ToString())
        Dim daystring As String = IIf(dtNow.Day.ToString().Length = 1, "0" & dtNow.Day.ToString(), dtNow.Day.ToString())
        Dim hourstring As String = IIf(dtNow.Hour.ToString().Length = 1, "0" & dtNow.Hour.ToString(), dtNow.Hour.ToString())
        Dim minutestring As String = IIf(dtNow.Minute.ToString().Length = 1, "0" & dtNow.Minute.ToString(), dtNow.Minute.ToString())
        Dim secondstring As String = IIf(dtNow.Second.ToString().Length = 1, "0" & dtNow.Second.ToString(), dtNow.Second.ToString())
        datestring = yearstring + monthstring + daystring + hourstring + minutestring + secondstring


        Return datestring
    End Function
    ''' <summary>
    ''' Uses the same padding, but orders the parts day, month, year to match the source file name.
    ''' Day 5 of month 3 gives "0503" followed by the four-digit year.
    ''' </summary>
    Private Shared Function GetDateStamp() As String
        Dim datestring As String = String.Empty
        Dim dtNow As DateTime = DateTime.Now
        Dim yearstring As String = dtNow.Year.ToString()
        Dim monthstring As String = IIf(dtNow.Month.ToString().Length = 1, "0" & dtNow.Month.ToString(), dtNow.Month.ToString())
        Dim daystring As String = IIf(dtNow.Day.ToString().Length = 1, "0" & dtNow.Day.ToString(), dtNow.Day.ToString())
        datestring = daystring + monthstring + yearstring

        Return datestring
    End Function
    ''' <summary>
    ''' Only writes to the log; a batch already in progress is neither waited for nor cancelled.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Logger.WriteServiceLog("StopOfService")
    End Sub

    ''' <summary>
    ''' Runs a full batch attempt at start and on each tick, and RunNLS's IsProcess check decides
    ''' whether the batch goes ahead.
    ''' </summary>
    Private Sub Timer1_Elapsed()
        Logger.WriteServiceLog("*****StartOfRunNLS******")
        Call RunNLS()
        Logger.WriteServiceLog("*****EndOfRunNLS******")
    End Sub

End Class
