' One batch through OnStart, as the service runs it, and one short test for each job it does:
' import, export, checksum, zip, encryption, archive and hand-off, audit.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports Xunit

''' <summary>
''' Runs one batch for all the tests. The constructor makes a work folder and a GnuPG home with a
''' new key pair, and exports the public half. It then starts TestService, keeps whether
''' StartService returned before the batch ended, and takes the one folder the batch made under
''' NLS/Target. Through IClassFixture, xUnit builds this once and hands it to each BatchTests
''' instance, so every test checks the same batch's outputs; Dispose stops the GnuPG agent.
''' </summary>
Public Class BatchFixture
    Implements IDisposable

    Public ReadOnly Folder As String
    Public ReadOnly Source As String
    Public ReadOnly GnuPGHome As String
    Public ReadOnly Target As String
    Public ReadOnly StartReturnedBeforeBatchEnded As Boolean

    Public Sub New()
        Folder = NewWorkFolder()
        ' Source is kept only as a path, because the archive test checks that it no longer exists
        ' after the batch.
        Source = Path.Combine(Folder, "NLS", "Source", TodaysSourceName())
        GnuPGHome = Path.Combine(Folder, "gnupg")
        Run("mkdir", "-m 700 """ & GnuPGHome & """")
        ' An empty passphrase under --batch lets this key be made, and later used by --decrypt,
        ' with no prompt.
        Run("gpg", Gpg("--passphrase """" --quick-gen-key ""NLS <nls@localhost>"" rsa2048 encr never"))
        Run("gpg", Gpg("--armor --output NLS/Keys/public.asc --export nls@localhost"))
        Dim service As New TestService()
        service.StartService()
        StartReturnedBeforeBatchEnded = service.ReturnedBeforeBatchEnded
        ' Single throws unless the batch made exactly one folder under NLS/Target, so any other
        ' count fails every test at construction.
        Target = Directory.GetDirectories(Path.Combine(Folder, "NLS", "Target")).Single()
    End Sub

    Public Function Gpg(arguments As String) As String
        Return "--homedir """ & GnuPGHome & """ --batch " & arguments
    End Function

    Public Function OneFile(folder As String, pattern As String) As String
        ' Single with AllDirectories throws on no match or on several, so each test also proves
        ' that its output is unique under the folder.
        Return Directory.GetFiles(folder, pattern, SearchOption.AllDirectories).Single()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("gpgconf", "--homedir """ & GnuPGHome & """ --kill gpg-agent")
    End Sub
End Class

Public Class BatchTests
    Implements IClassFixture(Of BatchFixture)

    Private ReadOnly _batch As BatchFixture

    Public Sub New(batch As BatchFixture)
        _batch = batch
    End Sub

    <Fact>
    Public Sub OnStartReturnsBeforeItsFirstBatchEnds()
        Assert.True(_batch.StartReturnedBeforeBatchEnded)
    End Sub

    <Fact>
    Public Sub ImportLeavesTheSheetsRowsLessDeleteDataRowCountInTheTable()
        Dim dt As New DataTable()
        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("constr").ConnectionString)
            Call New SqlDataAdapter("SELECT AccountNo, CustomerName, Amount FROM tblNLSData", con).Fill(dt)
        End Using
        ' The query has no ORDER BY, so the expected list assumes the rows come back in the order
        ' the sheet gave them.
        Assert.Equal({"1001|Alice|250.50", "1002|Bob|75.00", "1003|Carol|1200.00"},
                     dt.Rows.Cast(Of DataRow)().Select(Function(row) String.Join("|", row.ItemArray)))
    End Sub

    <Fact>
    Public Sub ExportWritesEveryRowOfTheProcedureToTheXml()
        Dim data As New DataSet()
        data.ReadXml(_batch.OneFile(_batch.Target, "*.xml"))
        Dim rows = data.Tables(0).Rows.Cast(Of DataRow)()
        ' ReadXml without a schema reads every column as text, so account numbers are compared as
        ' strings.
        Assert.Equal({"1001", "1002", "1003"}, rows.Select(Function(row) CStr(row("AccountNo"))))
        Assert.Equal("Carol", rows.Last()("CustomerName"))
    End Sub

    <Fact>
    Public Sub ChecksumFileHoldsTheSha256OfTheXmlBesideIt()
        Dim xml As String = _batch.OneFile(_batch.Target, "*.xml")
        Dim digest As String
        Using sha As SHA256 = SHA256.Create()
            digest = BitConverter.ToString(sha.ComputeHash(File.ReadAllBytes(xml))).Replace("-", "").ToLower()
        End Using
        ' The expected text follows the sha256sum layout: the lowercase hex digest, two spaces,
        ' the XML's file name and a line feed.
        Assert.Equal(digest & "  " & Path.GetFileName(xml) & vbLf, File.ReadAllText(_batch.OneFile(Path.GetDirectoryName(xml), "*.sha256")))
    End Sub

    <Fact>
    Public Sub ZipHoldsTheXmlFolder()
        Using archive = ZipFile.OpenRead(_batch.OneFile(_batch.Target, "*.zip"))
            Assert.Equal({".sha256", ".xml"}, archive.Entries.Select(Function(entry) Path.GetExtension(entry.Name)).OrderBy(Function(x) x))
        End Using
        Dim xmlFolder As String = Path.GetDirectoryName(_batch.OneFile(_batch.Target, "*.xml"))
        ' The second zip goes to the work folder root, outside Target, so the other tests'
        ' searches of Target still find only one zip.
        Assert.True(NLSData.GenerateZipFile(Path.Combine(_batch.Folder, "zip.log"), xmlFolder, Path.Combine(_batch.Folder, "again.zip"), False, ""))
    End Sub

    <Fact>
    Public Sub EncryptedFileDecryptsWithThePrivateKeyToTheZip()
        Dim pgp As String = _batch.OneFile(_batch.Target, "*.pgp")
        Assert.StartsWith("-----BEGIN PGP MESSAGE-----", File.ReadAllText(pgp))
        Dim decrypted As String = Path.Combine(_batch.Folder, "decrypted.zip")
        Run("gpg", _batch.Gpg("--output """ & decrypted & """ --decrypt """ & pgp & """"))
        ' Byte-for-byte equality shows that the .pgp holds the encrypted zip and not some other
        ' file.
        Assert.Equal(File.ReadAllBytes(_batch.OneFile(_batch.Target, "*.zip")), File.ReadAllBytes(decrypted))
    End Sub

    <Fact>
    Public Sub SourceIsArchivedAndThePgpFileCopied()
        Assert.False(File.Exists(_batch.Source))
        Dim archived As String = _batch.OneFile(Path.Combine(_batch.Folder, "NLS", "Archive"), "*")
        Assert.Matches("^NLS_Vantage_\d{14}\.xlsx$", Path.GetFileName(archived))
        ' Equal bytes with the test workbook show that the source was archived unchanged.
        Assert.Equal(File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "NLS.xlsx")), File.ReadAllBytes(archived))
        Dim copy As String = _batch.OneFile(Path.Combine(_batch.Folder, "NLS", "PGPCopy"), "*")
        Assert.Equal(File.ReadAllBytes(_batch.OneFile(_batch.Target, "*.pgp")), File.ReadAllBytes(copy))
    End Sub

    <Fact>
    Public Sub AuditLogsTheBatchInTheTableAndItsLogFile()
        Dim row As DataRow = LogRow(_batch.Source)
        Assert.True(CBool(row("IsSuccess")))
        ' On success the error columns hold empty strings, not DBNull.
        Assert.Equal("", row("ErrorMessage"))
        Assert.Equal("", row("ErrorFilePathName"))
        Assert.Equal("NLS/PGPCopy/" & Path.GetFileName(_batch.OneFile(_batch.Target, "*.pgp")), row("TargetFilePathName"))
        Dim batchLog As String = File.ReadAllText(CStr(row("BatchLogFilePathName")))
        Assert.Contains("TruncateData::Data Truncated Successfully", batchLog)
        Assert.Contains("DataImportedSuccessfully", batchLog)
        Assert.Contains("LogGeneratedInDatabaseSuccessfully", batchLog)
        ' The batch log's name ends with the batch ID, so it is mapped to BatchLog; the log folder
        ' must hold exactly that file and ServiceLog.txt.
        Assert.Equal({"BatchLog", "ServiceLog.txt"}, Directory.GetFiles(Path.Combine(_batch.Folder, "NLS", "Log")).
                     Select(Function(f) If(f.EndsWith(row("BatchID") & ".txt"), "BatchLog", Path.GetFileName(f))).OrderBy(Function(x) x))
    End Sub

End Class
