' Batches that fail: a failed step skips the rest, the source goes to ErrorFolderPath and the
' batch is logged with IsSuccess 0 and the error text.
Imports System.IO
Imports Xunit

Public Class FailureTests

    ''' <summary>
    ''' Starts the service with one appSetting changed, which returns once its first batch has
    ''' logged its end. It then stops the process and returns that batch's logged error text.
    ''' </summary>
    Private Shared Function RunFailingBatch(key As String, value As String) As String
        Dim folder As String = NewWorkFolder()
        ' The kill comes only after the batch's end marker is in the service log, so stopping the
        ' process does not cut the batch short.
        Run("kill", File.ReadAllText(StartUnderMonoService(folder, key, value)).Trim())
        Assert.True(File.Exists(Path.Combine(folder, "NLS", "Error", TodaysSourceName())))
        Assert.Empty(Directory.GetFiles(Path.Combine(folder, "NLS", "Source")))
        ' The log row is looked up by the source path the batch read, not by the file's new place
        ' in Error.
        Dim row As DataRow = LogRow(Path.Combine(folder, "NLS", "Source", TodaysSourceName()))
        Assert.False(CBool(row("IsSuccess")))
        Assert.Equal("NLS/Error/" & TodaysSourceName(), row("ErrorFilePathName"))
        Return CStr(row("ErrorMessage"))
    End Function

    <Fact>
    Public Sub FailedTruncateSkipsTheLaterStepsAndMovesTheSourceToTheErrorFolder()
        Dim message As String = RunFailingBatch("TableName", "tblMissing")
        Assert.StartsWith("TruncateData::ErrorOccurred", message)
        Assert.Contains("tblMissing", message)
        Assert.False(Directory.Exists("NLS/Target"))
        Assert.False(Directory.Exists("NLS/Archive"))
    End Sub

    <Fact>
    Public Sub SheetWithFewerRowsThanDeleteDataRowCountFailsInUpload()
        Dim message As String = RunFailingBatch("DeleteDataRowCount", "10")
        Assert.StartsWith("Upload::ErrorOccurred", message)
        ' GetFiles throws on a missing folder, so NLS/Target must exist here, yet it holds no XML.
        Assert.Empty(Directory.GetFiles("NLS/Target", "*.xml", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub MissingPublicKeyFailsInEncryption()
        Assert.StartsWith("EncryptFile::ErrorOccurred", RunFailingBatch("PgpPublicKeyFileName", "NLS/Keys/missing.asc"))
    End Sub

End Class
