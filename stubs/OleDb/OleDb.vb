' Stand-in for the OLE DB Excel provider, which Mono lacks: only the members NLSData.Upload calls.
' It reads the workbook named by Data Source in the connection string with ExcelDataReader
' (.xlsx and .xls alike). Its types stand in the global namespace, so they are found before
' Upload's Imports System.Data.OleDb.
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports ExcelDataReader

Public Class OleDbSchemaGuid
    Public Shared ReadOnly Tables As Guid = New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
End Class

Public Class OleDbConnection
    Implements IDisposable

    Friend ReadOnly FilePath As String

    Public Sub New(ByVal connectionString As String)
        Dim builder As New DbConnectionStringBuilder()
        builder.ConnectionString = connectionString
        FilePath = CStr(builder("Data Source"))
    End Sub

    Public Sub Open()
        If Not File.Exists(FilePath) Then
            Throw New FileNotFoundException("The workbook was not found.", FilePath)
        End If
    End Sub

    ''' <summary>
    ''' Lists the workbook's sheets as "Name$" in TABLE_NAME, the first sheet first.
    ''' </summary>
    Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("TABLE_NAME", GetType(String))
        Using reader = OpenReader()
            Do
                dt.Rows.Add(reader.Name & "$")
            Loop While reader.NextResult()
        End Using
        Return dt
    End Function

    Friend Function OpenReader() As IExcelDataReader
        Return ExcelReaderFactory.CreateReader(File.OpenRead(FilePath))
    End Function

    Public Sub Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class OleDbDataAdapter
    Implements IDisposable

    Private ReadOnly _sheet As String
    Private ReadOnly _connection As OleDbConnection

    ''' <summary>
    ''' Takes the sheet from "SELECT * FROM [Name$]".
    ''' </summary>
    Public Sub New(ByVal selectCommandText As String, ByVal connection As OleDbConnection)
        Dim first As Integer = selectCommandText.IndexOf("["c) + 1
        _sheet = selectCommandText.Substring(first, selectCommandText.LastIndexOf("]"c) - first).TrimEnd("$"c)
        _connection = connection
    End Sub

    ''' <summary>
    ''' The sheet's first row gives the column names (as HDR=Yes does), the rest become rows.
    ''' Returns the number of rows added.
    ''' </summary>
    Public Function Fill(ByVal dt As DataTable) As Integer
        Dim count As Integer = 0
        Using reader = _connection.OpenReader()
            While reader.Name <> _sheet
                If Not reader.NextResult() Then
                    Throw New ArgumentException("The workbook has no sheet " & _sheet & ".")
                End If
            End While
            If reader.Read() Then
                For i As Integer = 0 To reader.FieldCount - 1
                    dt.Columns.Add(Convert.ToString(reader.GetValue(i)), GetType(String))
                Next
            End If
            While reader.Read()
                Dim values(dt.Columns.Count - 1) As Object
                For i As Integer = 0 To values.Length - 1
                    values(i) = Convert.ToString(reader.GetValue(i))
                Next
                dt.Rows.Add(values)
                count += 1
            End While
        End Using
        Return count
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
