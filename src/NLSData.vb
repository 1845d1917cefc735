' Shared helpers for each step of the batch, with no instance state, read their settings from the
' application config, log progress through Logger, and mostly report failure through the ByRef
' isErrorOccurred and strErrorText pair instead of throwing. On the import side, TruncateData can
' empty the configured table, Upload reads the first sheet of a spreadsheet into a DataTable and
' bulk-copies it into that same table, and LogTable writes one outcome row per batch. On the
' export side, ExportNLSData fills a DataTable from a stored procedure and hands it to
' Export.XmlExport. The companion helpers then write a checksum-named file, zip a folder,
' PGP-encrypt a file, and move or copy files to archive or error locations, all with paths
' supplied by the caller.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Configuration
Imports System.Net.Mail

Imports System.Security.Cryptography

Imports System.IO.Compression
Imports System.Linq

Public Class NLSData

    Public Shared IsProcess As Boolean

    ''' <summary>
    ''' Inserts one audit row into tblNLSLogs for a batch, taking its success flag as the negation
    ''' of isErrorOccurred. A failure of the INSERT itself is only written to the log, so the caller
    ''' never learns of it. Failures from reading the connection string or opening the connection
    ''' happen before the Try and do propagate to the caller.
    ''' </summary>
    Public Shared Sub LogTable(ByVal strLogFileName As String, _
                               ByVal strBatchID As String, _
                               ByVal strSourceFilePathName As String, _
                               ByVal strTargetFilePathName As String, _
                               ByVal strErrorFilePathName As String, _
                               ByVal strBatchLogFilePathName As String, _
                               ByVal isErrorOccurred As Boolean, _
                               ByVal strErrorMessage As String)


        ' The table stores success rather than error, so a batch with isErrorOccurred = False is
        ' logged as IsSuccess = 1.
        Dim IsSuccess As Boolean = Not isErrorOccurred

        Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("constr").ConnectionString
        Logger.WriteLog(strLogFileName, "constr loaded")

        Using con As New SqlConnection(constr)
            con.Open()
            Dim command As SqlCommand = New SqlCommand()
            command.Connection = con
            Dim strQuery As String = String.Empty

            ' CreatedOn comes from the database server clock through GETDATE(), not from this
            ' machine's time. The column name SorceFilePathName must match the table as spelled.
            strQuery = " INSERT INTO tblNLSLogs (  BatchID, SorceFilePathName  ,TargetFilePathName , ErrorFilePathName , BatchLogFilePathName , IsSuccess , ErrorMessage , CreatedOn  ) " & _
                        "VALUES (@BatchID, @SorceFilePathName, @TargetFilePathName, @ErrorFilePathName, @BatchLogFilePathName, @IsSuccess, @ErrorMessage, GETDATE())"

            command.CommandText = strQuery
            ' Each Nothing argument is sent as an empty string, so these columns receive '' rather
            ' than NULL when a path or message is missing.
            command.Parameters.AddWithValue("@BatchID", If(strBatchID, String.Empty))
            command.Parameters.AddWithValue("@SorceFilePathName", If(strSourceFilePathName, String.Empty))
            command.Parameters.AddWithValue("@TargetFilePathName", If(strTargetFilePathName, String.Empty))
            command.Parameters.AddWithValue("@ErrorFilePathName", If(strErrorFilePathName, String.Empty))
            command.Parameters.AddWithValue("@BatchLogFilePathName", If(strBatchLogFilePathName, String.Empty))
            ' Convert.ToInt32 turns True into 1 and False into 0 for the bit-style column.
            command.Parameters.AddWithValue("@IsSuccess", Convert.ToInt32(IsSuccess))
            command.Parameters.AddWithValue("@ErrorMessage", If(strErrorMessage, String.Empty))

            Try
                Logger.WriteLog(strLogFileName, "LogTable::CommandText:" + strQuery)
                command.ExecuteNonQuery()
                Logger.WriteLog(strLogFileName, "LogGeneratedInDatabaseSuccessfully")
            Catch ex As Exception
                Logger.WriteLog(strLogFileName, "LogTable:ErrorOccurred:" + ex.Message.ToString + " Write On " & Now())
            Finally
                con.Close()
                con.Dispose()
            End Try
        End Using
    End Sub


    ''' <summary>
    ''' Removes every row from the table named by the TableName setting. A failed TRUNCATE is
    ''' reported through the ByRef flag and message. Connection setup sits outside the Try, so an
    ''' unreachable server throws to the caller instead.
    ''' </summary>
    Public Shared Sub TruncateData(ByVal strLogFileName As String, ByRef isErrorOccurred As Boolean, ByRef strErrorText As String)

        Dim strTableName As String = System.Configuration.ConfigurationManager.AppSettings("TableName")
        Logger.WriteLog(strLogFileName, "TruncateData::TableName" + strTableName)

        Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("constr").ConnectionString
        Logger.WriteLog(strLogFileName, "constr loaded")

        Using con As New SqlConnection(constr)
            con.Open()
            Dim command As SqlCommand = New SqlCommand()
            command.Connection = con
            Dim strTruncateQuery As String = String.Empty

            ' The table name is concatenated directly into the SQL text and cannot be a parameter.
            ' The TableName setting must therefore hold a valid, already-quoted-if-needed table
            ' identifier.
            strTruncateQuery = "TRUNCATE TABLE " + strTableName
            command.CommandText = strTruncateQuery

            Logger.WriteLog(strLogFileName, "TruncateData::TruncateQuery" + command.CommandText)

            Try
                command.ExecuteNonQuery()
                Logger.WriteLog(strLogFileName, "TruncateData::Data Truncated Successfully")
            Catch ex As Exception
                strErrorText = "TruncateData::ErrorOccurred-Message" + ex.Message.ToString + " Write On " & Now()
                Logger.WriteLog(strLogFileName, strErrorText)
                Logger.WriteLog(strLogFileName, "TruncateData::ErrorOccurred-" + ex.StackTrace.ToString + " Write On " & Now())
                ' isErrorOccurred is only ever set to True here and never reset. A caller can pass
                ' one flag through several steps and check it once at the end.
                isErrorOccurred = True
            Finally
                con.Close()
                con.Dispose()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Loads a spreadsheet into the configured table. It opens the file through OLE DB, reads the
    ''' first sheet the provider lists, drops a configured number of leading rows, then bulk-inserts
    ''' the rest. Errors in any stage set isErrorOccurred and strErrorText. If the configured source
    ''' folder does not exist, nothing is done and the flags are left untouched.
    ''' </summary>
    Public Shared Sub Upload(ByVal strLogFileName As String, _
                             ByVal strSourceFilePathName As String, _
                             ByRef isErrorOccurred As Boolean, _
                             ByRef strErrorText As String)
        Try

            Dim strTableName As String = System.Configuration.ConfigurationManager.AppSettings("TableName")
            Logger.WriteLog(strLogFileName, "TableName:" + strTableName)

            Dim strSourcefolderPath As String = System.Configuration.ConfigurationManager.AppSettings("SourceFolderPath")
            Logger.WriteLog(strLogFileName, "SourceFolderPath:" + strSourcefolderPath)

            Dim strSourceFileName As String = System.Configuration.ConfigurationManager.AppSettings("SourceFileName")
            Logger.WriteLog(strLogFileName, "SourceFileName:" + strSourceFileName)

            Dim strSourceFileExtension As String = System.Configuration.ConfigurationManager.AppSettings("SourceFileExtension")
            Logger.WriteLog(strLogFileName, "SourceFileExtension:" + strSourceFileExtension)

            Dim strColumnList As String = System.Configuration.ConfigurationManager.AppSettings("ColumnList")
            Logger.WriteLog(strLogFileName, "ColumnList:" + strColumnList)

            ' DeleteDataRowCount is the number of data rows to discard from the top of the sheet
            ' after the header row has been read as column names.
            Dim iDeleteRowCount As Integer = CInt(System.Configuration.ConfigurationManager.AppSettings("DeleteDataRowCount"))
            Logger.WriteLog(strLogFileName, "iDeleteRowCount:" & iDeleteRowCount)

            'Split the List of columns with `,`                
            Dim ColumnListarr As String() = strColumnList.Split(New Char() {","c})
            Dim iColumnCount As Integer = ColumnListarr.Count
            Logger.WriteLog(strLogFileName, "ColumnCount:" & iColumnCount)

            ' Only the folder named in config is checked here. The file itself is the
            ' caller-supplied strSourceFilePathName, which need not lie inside that folder.
            Dim sourceDirectoryInfo As New DirectoryInfo(strSourcefolderPath)
            If (sourceDirectoryInfo.Exists) Then

                Dim sourceFile As New FileInfo(strSourceFilePathName)
                If (sourceFile.Exists) Then
                    Dim connString As String = String.Empty
                    ' The extension comes from config, not from the actual file. Any value other
                    ' than ".xls" or ".xlsx" leaves connString empty, so Xcon.Open fails and the
                    ' inner Catch reports it.
                    Select Case strSourceFileExtension
                        Case ".xls"
                            connString = ConfigurationManager.ConnectionStrings("Excel03ConString").ConnectionString
                        Case ".xlsx"
                            connString = ConfigurationManager.ConnectionStrings("Excel07+ConString").ConnectionString
                    End Select

                    ' The configured connection string must contain a {0} placeholder where the
                    ' spreadsheet path is substituted.
                    connString = String.Format(connString, strSourceFilePathName)
                    Logger.WriteLog(strLogFileName, "connString:" + connString)

                    Try

                        Using Xcon As New OleDbConnection(connString)
                            Xcon.Open()

                            'Get sheet name
                            Dim Sheet = Xcon.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing).Rows(0)("TABLE_NAME").ToString
                            Logger.WriteLog(strLogFileName, "SheetName-" + Sheet)
                            Dim dt As New DataTable

                            'Extract the data from excel sheet in to the Datatable dt
                            Using sqlDa As New OleDbDataAdapter("SELECT * FROM [" & Sheet & "]", Xcon)
                                sqlDa.Fill(dt)
                                ' The removal always takes index 0, so N iterations drop the first
                                ' N rows. With 3 configured and 10 rows read, 7 remain. If the
                                ' setting exceeds the row count, RemoveAt throws and the batch is
                                ' marked as failed.
                                If iDeleteRowCount > 0 Then
                                    For i As Integer = 1 To iDeleteRowCount Step 1
                                        dt.Rows.RemoveAt(0)
                                    Next
                                End If
                                Logger.WriteLog(strLogFileName, "ImportExcelRowCount-" & dt.Rows.Count)
                            End Using
                            Xcon.Close()

                            'Upload Data from Datatable dt to Database
                            Dim constr As String = System.Configuration.ConfigurationManager.ConnectionStrings("constr").ConnectionString
                            Using con As New SqlConnection(constr)
                                con.Open()
                                ' No ColumnMappings are added, so SqlBulkCopy matches spreadsheet
                                ' columns to table columns by position. The sheet's column order
                                ' must match the table's.
                                Using sqlBulkCopy As New SqlBulkCopy(con)
                                    sqlBulkCopy.DestinationTableName = strTableName
                                    For i As Integer = 0 To iColumnCount - 1 Step 1
                                        Dim strColValue As String = dt.Columns(i).ColumnName
                                        Dim strColName As String = strColumnList.Split(New Char() {","c})(i)
                                    Next
                                    sqlBulkCopy.WriteToServer(dt)
                                    Logger.WriteLog(strLogFileName, "DataImportedSuccessfully")
                                    con.Close()
                                    con.Dispose()
                                End Using
                            End Using
                        End Using
                    Catch ex As Exception
                        strErrorText = "Upload::ErrorOccurred-Message" + ex.Message.ToString + " Write On " & Now()
                        Logger.WriteLog(strLogFileName, strErrorText)
                        Logger.WriteLog(strLogFileName, "Upload::ErrorOccurred-" + ex.StackTrace.ToString + " Write On " & Now())
                        isErrorOccurred = True
                    End Try
                Else
                    strErrorText = "Upload::ErrorOccurred-Message: File Not Found" + strSourceFilePathName + " Write On " & Now()
                    Logger.WriteLog(strLogFileName, strErrorText)
                    isErrorOccurred = True
                End If

            End If

        Catch ex As Exception
            strErrorText = "Upload::ErrorOccurred-Message" + ex.Message.ToString + " Write On " & Now()
            Logger.WriteLog(strLogFileName, strErrorText)
            isErrorOccurred = True
        End Try

    End Sub


    Private Shared Function ExtractDataFromDB(ByVal strLogFileName As String) As DataTable
        Dim dt As New DataTable

        Using con As New SqlConnection()
            con.ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("constr").ConnectionString
            con.Open()
            Using command As New SqlCommand()
                command.Connection = con
                command.CommandText = "[dbo].[UspGetNLSData]"
                Logger.WriteLog(strLogFileName, "command.CommandText:" + command.CommandText)

                command.CommandType = CommandType.StoredProcedure
                command.Parameters.Add(New SqlParameter("@CallingFrom", "S"))
                Dim sqlda As New SqlDataAdapter(command)
                Try
                    sqlda.Fill(dt)
                    Logger.WriteLog(strLogFileName, "Row Count-" & dt.Rows.Count)
                Catch ex As Exception
                    Logger.WriteLog(strLogFileName, "Upload::ErrorOccurred-Message" + ex.Message.ToString + " Write On " & Now())
                    Logger.WriteLog(strLogFileName, "ErrorOccurred:ExtractDataFromDB-" + ex.StackTrace.ToString)
                    Throw
                End Try
            End Using
            con.Close()
            con.Dispose()
        End Using
        Return dt
    End Function

#Region "Export Data"
    ''' <summary>
    ''' Produces the export file. It ensures the configured target folder exists, then passes the
    ''' stored-procedure result to Export.XmlExport, which writes it to XmlSaveFilePathName. Folder
    ''' creation runs before the Try, so a failure there throws rather than setting the flags.
    ''' </summary>
    Public Shared Sub ExportNLSData(ByVal strLogFileName As String, _
                                    ByVal XmlSaveFilePathName As String, _
                                    ByRef isErrorOccurred As Boolean, _
                                    ByRef strErrorText As String)

        Dim strTargetFolderPath As String = System.Configuration.ConfigurationManager.AppSettings("TargetFolderPath")
        Logger.WriteLog(strLogFileName, "TableName:" + strTargetFolderPath)

        Dim strTargetFileName As String = System.Configuration.ConfigurationManager.AppSettings("TargetFileName")
        Logger.WriteLog(strLogFileName, "TableName:" + strTargetFileName)

        Dim targetDirectoryInfo As New DirectoryInfo(strTargetFolderPath)
        ' The folder created is the configured TargetFolderPath, while the XML is written to the
        ' caller's XmlSaveFilePathName. The two paths are not tied together here.
        If Not (targetDirectoryInfo.Exists) Then
            targetDirectoryInfo.Create()
        End If

        Logger.WriteLog(strLogFileName, "Start --ExtractDataFromDB")

        Try
            ' ExtractDataFromDB runs inside this Try, so a connection or procedure failure during
            ' extraction is also caught and reported through the ByRef flags.
            Call Export.XmlExport(strLogFileName, ExtractDataFromDB(strLogFileName), XmlSaveFilePathName)
        Catch ex As Exception
            strErrorText = "ExportNLSData::ErrorOccurred-Message" + ex.Message.ToString + " Write On " & Now()
            Logger.WriteLog(strLogFileName, strErrorText)
            Logger.WriteLog(strLogFileName, "ExportNLSData::ErrorOccurred-" + ex.StackTrace.ToString + " Write On " & Now())
            isErrorOccurred = True
        End Try
        Logger.WriteLog(strLogFileName, "End --ExtractDataFromDB")

    End Sub


#End Region

#Region "Generate SHA256 File"
    ''' <summary>
    ''' Creates or overwrites the file at strSha256SumFilePathName and writes one sha256sum line
    ''' into it: the SHA-256 of the XML file's bytes in lowercase hex, two spaces and the XML file's
    ''' name, so sha256sum -c passes in that folder. The returned value is True only when the write
    ''' completed.
    ''' </summary>
    Public Shared Function GenerateSha256SumFile(ByVal strLogFileName As String, _
                                                 ByVal strXmlFilePathName As String, _
                                                 ByVal strSha256SumFilePathName As String, _
                                                 ByRef isErrorOccurred As Boolean, _
                                                 ByRef strErrorText As String) As Boolean
        Dim isSuccess As Boolean = False

        Try
            Using outfile As New StreamWriter(strSha256SumFilePathName)
                Using sha As SHA256 = SHA256.Create()
                    Dim hash As Byte() = sha.ComputeHash(File.ReadAllBytes(strXmlFilePathName))
                    outfile.Write(BitConverter.ToString(hash).Replace("-", "").ToLower() & "  " & Path.GetFileName(strXmlFilePathName) & vbLf)
                End Using
                isSuccess = True
            End Using
        Catch ex As Exception
            strErrorText = "GenerateSha256SumFile:ErrorOccurred-" + ex.Message.ToString + " Write On " & Now()
            Logger.WriteLog(strLogFileName, strErrorText)
            Logger.WriteLog(strLogFileName, "GenerateSha256SumFile:ErrorOccurred-" + ex.StackTrace.ToString + " Write On " & Now())
            isErrorOccurred = True
        End Try

        Return isSuccess
    End Function
#End Region

#Region "Zip Folder"

    ''' <summary>
    ''' Zips the contents of folderPath into a new archive at zipPath. ZipFile.CreateFromDirectory
    ''' throws if zipPath already exists, and that case is reported through the ByRef flags.
    ''' </summary>
    Public Shared Function GenerateZipFile(ByVal strLogFileName As String, _
                                           ByVal folderPath As String, _
                                           ByVal zipPath As String, _
                                           ByRef isErrorOccurred As Boolean, _
                                           ByRef strErrorText As String) As Boolean
        Dim isSuccess As Boolean = False
        Try
            ZipFile.CreateFromDirectory(folderPath, zipPath)
            isSuccess = True
        Catch ex As Exception
            strErrorText = "GenerateZipFile:ErrorOccurred-" + ex.Message.ToString + " Write On " & Now()
            Logger.WriteLog(strLogFileName, strErrorText)
            Logger.WriteLog(strLogFileName, "GenerateZipFile:ErrorOccurred-" + ex.StackTrace.ToString + " Write On " & Now())
            isErrorOccurred = True
        End Try
        Return isSuccess
    End Function
#End Region


    ''' <summary>
    ''' Builds a 14-digit yyyyMMddHHmmss stamp by zero-padding each one-digit part. A month of 7
    ''' becomes "07" and an hour of 9 becomes "09", so the stamp always has a fixed width for
    ''' four-digit years.
    ''' </summary>
    Private Shared Function GetDateTimeStamp() As String
        Dim strDateTimeStamp As String = String.Empty
        Dim dtNow As DateTime = DateTime.Now
        Dim Yr As String = dtNow.Year.ToString
        Dim Mn As String = IIf(dtNow.Month.ToString.Length = 1, "0" & dtNow.Month.ToString, dtNow.Month.ToString)
        Dim Dt As String = IIf(dtNow.Day.ToString.Length = 1, "0" & dtNow.Day.ToString, dtNow.Day.ToString)

        Dim Hr As String = IIf(dtNow.Hour.ToString.Length = 1, "0" & dtNow.Hour.ToString, dtNow.Hour.ToString)
        Dim Mi As String = IIf(dtNow.Minute.ToString.Length = 1, "0" & dtNow.Minute.ToString, dtNow.Minute.ToString)
        Dim Se As String = IIf(dtNow.Second.ToString.Length = 1, "0" & dtNow.Second.ToString, dtNow.Second.ToString)

        strDateTimeStamp = Yr + Mn + Dt + Hr + Mi + Se

        Return strDateTimeStamp
    End Function

#Region "Encryption"

    ''' <summary>
    ''' PGP-encrypts the source file into encryptedFilePathName using the public key file named in
    ''' config. A missing source file sets isErrorOccurred without filling strErrorText. An
    ''' exception from the encryption itself fills strErrorText and the log and sets isErrorOccurred.
    ''' </summary>
    Public Shared Sub EncryptFile(ByVal strLogFileName As String, _
                                  ByVal strSourceFilePathName As String, _
                                  ByVal encryptedFilePathName As String, _
                                  ByRef isErrorOccurred As Boolean, ByRef strErrorText As String)


        Dim PgpPublicKeyFileName As String = System.Configuration.ConfigurationManager.AppSettings("PgpPublicKeyFileName")

        Try
            If IO.File.Exists(strSourceFilePathName) Then
                Dim obj As New PgpUtil.PgpEncryptFile
                obj.EncryptFile(strSourceFilePathName, encryptedFilePathName, PgpPublicKeyFileName)
                Logger.WriteLog(strLogFileName, "File Encrypted Successfully")
            Else
                Logger.WriteLog(strLogFileName, "ErrorOccurred:Encryption-FileNotFoundForEncryption")
                isErrorOccurred = True
            End If

        Catch ex As Exception
            strErrorText = "EncryptFile::ErrorOccurred-Message" + ex.Message.ToString + " Write On " & Now()
            Logger.WriteLog(strLogFileName, strErrorText)
            Logger.WriteLog(strLogFileName, "ErrorOccurred:Encryption-" + ex.StackTrace.ToString)
            isErrorOccurred = True
        End Try
    End Sub

#End Region

#Region "Move Files to Archive Directory"
    Public Shared Sub MoveSourceFileToArchive(ByVal strLogFileName As String, _
                                              ByVal strSourceFilePathName As String, _
                                              ByVal strTargetArchiveFolderPath As String, _
                                              ByVal strSourceFileName As String, _
                                              ByRef isErrorOccurred As Boolean, _
                                              ByRef strErrorText As String)
        Dim strSourceFileExtension As String = System.Configuration.ConfigurationManager.AppSettings("SourceFileExtension")
        Dim strArchiveFileName As String = System.Configuration.ConfigurationManager.AppSettings("ArchiveFileName")

        ' The parts are joined with no separator. For the archive path to land inside the folder,
        ' TargetArchiveFolderPath must end with a path separator, and ArchiveFileName is the fixed
        ' prefix before the stamp.
        Dim DestinationFileName As String = strTargetArchiveFolderPath + strArchiveFileName + GetDateTimeStamp() + strSourceFileExtension
        Try
            ' File.Move throws if the destination exists. The per-second stamp makes this a clash
            ' only when two archives are made in the same second.
            System.IO.File.Move(strSourceFilePathName, DestinationFileName)
            Logger.WriteLog(strLogFileName, "File Moved to Archive Folder Successfully")
        Catch ex As Exception
            strErrorText = "MoveSourceFileToArchive::ErrorOccurred-Message" + ex.Message.ToString + " Write On " & Now()
            Logger.WriteLog(strLogFileName, strErrorText)
            Logger.WriteLog(strLogFileName, "MoveSourceFileToArchive::ErrorOccurred:" + ex.StackTrace.ToString)
            isErrorOccurred = True
        End Try

    End Sub
#End Region

#Region "MoveSourceFileToErrorFolder"
    ''' <summary>
    ''' Moves the source file to the exact path the caller gives. File.Move throws if that path
    ''' already exists or its folder is missing, and the message is then recorded in strErrorText
    ''' and the log.
    ''' </summary>
    Public Shared Sub MoveSourceFileToErrorFolder(ByVal strLogFileName As String, _
                                                  ByVal strSourceFilePathName As String, _
                                                  ByVal strErrorFilePathName As String, _
                                                  ByRef isErrorOccurred As Boolean, _
                                                  ByRef strErrorText As String)


        Try
            System.IO.File.Move(strSourceFilePathName, strErrorFilePathName)
            Logger.WriteLog(strLogFileName, "File Moved to Error Folder Successfully")
        Catch ex As Exception
            strErrorText = "MoveSourceFileToErrorFolder::ErrorOccurred-Message" + ex.Message.ToString + " Write On " & Now()
            Logger.WriteLog(strLogFileName, strErrorText)
            Logger.WriteLog(strLogFileName, "MoveSourceFileToErrorFolder::ErrorOccurred-" + ex.StackTrace.ToString)
            isErrorOccurred = True
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Copies the file to strTargetCopyPGPFileName and leaves the original in place. This File.Copy
    ''' overload does not overwrite, so an existing target file raises an exception, which is logged
    ''' and stored in strErrorText.
    ''' </summary>
    Public Shared Sub CopyPGPFile(ByVal strLogFileName As String, _
                                   ByVal strSourceFilePathName As String, _
                                   ByVal strTargetCopyPGPFileName As String, _
                                   ByRef isErrorOccurred As Boolean, _
                                   ByRef strErrorText As String)

        Try
            System.IO.File.Copy(strSourceFilePathName, strTargetCopyPGPFileName)
            Logger.WriteLog(strLogFileName, "File Moved to Error Folder Successfully")
        Catch ex As Exception
            strErrorText = "CopyPGPFile::ErrorOccurred-Message" + ex.Message.ToString + " Write On " & Now()
            Logger.WriteLog(strLogFileName, strErrorText)
            Logger.WriteLog(strLogFileName, "CopyPGPFile::ErrorOccurred-" + ex.StackTrace.ToString)
            isErrorOccurred = True
        End Try
    End Sub

End Class
