' The service as its hosts run it: mono-service starts and stops it, installutil runs its
' installer, and a start with nothing to do writes only the service log.
Imports System.IO
Imports Xunit

Public Class ServiceTests

    <Fact>
    Public Sub MonoServiceStartsTheServiceTicksAndSigtermStopsIt()
        Dim folder As String = NewWorkFolder()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "public.asc"), Path.Combine(folder, "NLS", "Keys", "public.asc"))
        Dim lockFile As String = StartUnderMonoService(folder, "TimerInterval", "1")
        Try
            Dim started As String = ServiceLog(folder)
            Assert.Contains("StartOfService", started)
            Assert.Contains("EndOfBatch::BatchID", started)
            ' A minute on, the timer's tick runs another batch, which finds today's file archived.
            WaitForServiceLog(folder, "FileNotAvailableToProcess", seconds:=90)
        Finally
            Run("kill", File.ReadAllText(lockFile).Trim())
        End Try
        WaitForServiceLog(folder, "StopOfService")
        Assert.Single(Directory.GetFiles(Path.Combine(folder, "NLS", "Archive")))
    End Sub

    <Fact>
    Public Sub InstallUtilRunsTheInstallerAndTheUninstaller()
        Dim installUtil As String = "/usr/lib/mono/4.5/installutil.exe"
        ' Mono's installutil reads an argument that starts with "/" as an option, so the exe is named
        ' relative to its folder.
        Dim folder As String = Path.GetDirectoryName(ServiceExe)
        Assert.Contains("OnAfterInstall", Run("mono", installUtil & " NLSService.exe", folder))
        Assert.Contains("OnAfterUninstall", Run("mono", installUtil & " /uninstall NLSService.exe", folder))
    End Sub

    <Fact>
    Public Sub StartWithNoFolderNoFileOrABatchRunningWritesOnlyTheServiceLog()
        Dim folder As String = NewWorkFolder(withSource:=False)
        Dim service As New TestService()
        service.StartService()
        Assert.Contains("FileNotAvailableToProcess", File.ReadAllText("NLS/Log/ServiceLog.txt"))

        Directory.Delete(Path.Combine(folder, "NLS", "Source"))
        service.StartService()
        Assert.Contains("SourceFolderNotAvailableToProcess", File.ReadAllText("NLS/Log/ServiceLog.txt"))

        NewWorkFolder()
        NLSData.IsProcess = True
        Try
            service.StartService()
        Finally
            NLSData.IsProcess = False
        End Try
        Assert.Contains("Batch Is Already Running", File.ReadAllText("NLS/Log/ServiceLog.txt"))
        Assert.Equal({"ServiceLog.txt"}, Directory.GetFiles("NLS/Log").Select(Function(f) Path.GetFileName(f)))
        Assert.Single(Directory.GetFiles("NLS/Source"))
    End Sub

End Class
