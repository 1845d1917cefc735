' Test helpers: a service whose OnStart the tests can call, a fresh working folder
' for each batch (the settings' paths are relative to it), the service under mono-service, and
' running the tools the tests check with (gpg, mono-service, installutil).
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Xml.Linq
Imports Xunit

' The tests share one database and the working directory, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TestService
    Inherits NlsService

    Public ReturnedBeforeBatchEnded As Boolean

    ''' <summary>Calls OnStart, notes whether it returned before its batch ended, and waits for that
    ''' batch, which runs on another thread.</summary>
    Public Sub StartService()
        Dim ended As Integer = Occurrences(Environment.CurrentDirectory, "*****EndOfRunNLS******")
        OnStart(Nothing)
        ReturnedBeforeBatchEnded = Occurrences(Environment.CurrentDirectory, "*****EndOfRunNLS******") = ended
        WaitForServiceLog(Environment.CurrentDirectory, "*****EndOfRunNLS******", times:=ended + 1)
    End Sub
End Class

Public Module TestHelpers

    ''' <summary>Makes a fresh working folder with the folders the README's steps make, and
    ''' today's source file in NLS/Source/ unless withSource is False.</summary>
    Public Function NewWorkFolder(Optional withSource As Boolean = True) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "nls-test-" & Guid.NewGuid().ToString("N"))
        For Each name In {"Source", "Error", "PGPCopy", "Keys"}
            Directory.CreateDirectory(Path.Combine(folder, "NLS", name))
        Next
        If withSource Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "NLS.xlsx"), Path.Combine(folder, "NLS", "Source", TodaysSourceName()))
        Environment.CurrentDirectory = folder
        Return folder
    End Function

    Public Function TodaysSourceName() As String
        Return "NLS_Vantage - Vantage_NLS_" & Date.Now.ToString("ddMMyyyy") & ".xlsx"
    End Function

    Public ReadOnly ServiceExe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NLSService.exe")

    ''' <summary>Starts a copy of NLSService.exe under mono-service in folder, with these appSettings
    ''' (key, value, ...) changed in its config, and waits for its first batch to end. Returns the lock
    ''' file that holds its PID. (Mono caches appSettings, so a test can't change them in-process.)</summary>
    Public Function StartUnderMonoService(folder As String, ParamArray settings() As String) As String
        Dim bin As String = Path.Combine(folder, "bin")
        Directory.CreateDirectory(bin)
        For Each file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Concat({ServiceExe})
            IO.File.Copy(file, Path.Combine(bin, Path.GetFileName(file)))
        Next
        Dim config As XDocument = XDocument.Load(ServiceExe & ".config")
        For i As Integer = 0 To settings.Length - 1 Step 2
            Dim key As String = settings(i)
            config.Descendants("add").Single(Function(add) CStr(add.Attribute("key")) = key).SetAttributeValue("value", settings(i + 1))
        Next
        config.Save(Path.Combine(bin, "NLSService.exe.config"))
        Dim lockFile As String = Path.Combine(folder, "nls.lock")
        Run("mono-service", "-d:""" & folder & """ -l:""" & lockFile & """ """ & Path.Combine(bin, "NLSService.exe") & """")
        WaitForServiceLog(folder, "*****EndOfRunNLS******")
        Return lockFile
    End Function

    Public Function WaitForServiceLog(folder As String, text As String, Optional seconds As Integer = 60, Optional times As Integer = 1) As String
        For i As Integer = 1 To seconds * 10
            If Occurrences(folder, text) >= times Then Return ServiceLog(folder)
            Thread.Sleep(100)
        Next
        Throw New TimeoutException(text & " is not in " & folder & "'s service log " & times & " time(s)")
    End Function

    Public Function Occurrences(folder As String, text As String) As Integer
        Return ServiceLog(folder).Split({text}, StringSplitOptions.None).Length - 1
    End Function

    ''' <summary>The service log in folder, read while the service may still append to it (Mono
    ''' refuses a writer while a plain File.ReadAllText holds the file).</summary>
    Public Function ServiceLog(folder As String) As String
        Dim serviceLogPath As String = Path.Combine(folder, "NLS", "Log", "ServiceLog.txt")
        If Not File.Exists(serviceLogPath) Then Return ""
        Using reader As New StreamReader(New FileStream(serviceLogPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>The tblNLSLogs row of the batch that read this source file, through the service's constr.</summary>
    Public Function LogRow(sourceFilePathName As String) As DataRow
        Dim dt As New DataTable()
        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("constr").ConnectionString)
            Dim command As New SqlCommand("SELECT * FROM tblNLSLogs WHERE SorceFilePathName = @Source", con)
            command.Parameters.AddWithValue("@Source", sourceFilePathName)
            Call New SqlDataAdapter(command).Fill(dt)
        End Using
        Return dt.Rows.Cast(Of DataRow)().Single()
    End Function

    Public Function Run(fileName As String, arguments As String, Optional workingDirectory As String = Nothing) As String
        Dim info As New ProcessStartInfo(fileName, arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True,
            .WorkingDirectory = If(workingDirectory, Environment.CurrentDirectory)}
        Using process As Process = Process.Start(info)
            Dim errors = process.StandardError.ReadToEndAsync()
            Dim output As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            If process.ExitCode <> 0 Then Throw New InvalidOperationException(fileName & " " & arguments & " failed: " & output & errors.Result)
            Return output & errors.Result
        End Using
    End Function

End Module
