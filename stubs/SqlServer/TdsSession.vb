' Part of the SQL Server stand-in: one client connection. It reads TDS messages (pre-login,
' login, SQL batch, RPC, bulk load, attention), runs their SQL on SQLite and answers with the
' tokens of MS-TDS 7.4: COLMETADATA, ROW, DONE/DONEINPROC/DONEPROC, RETURNSTATUS and ERROR.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Each accepted connection gets one session on its own thread. Run reads a whole message through
''' ReadMessage, picks the handler by packet type, and Send splits that handler's complete reply
''' into packets. Batches and RPC calls both end in Execute, which rewrites the SQL and turns SQLite
''' results into TDS tokens. One SQLite connection lasts as long as the session. _bulkTable, set by
''' an "insert bulk" batch, names the table that the following bulk-load message inserts into, so
''' that batch has to come first.
''' </summary>
Public Class TdsSession

    Private Const PacketSize As Integer = 4096
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _db As SqliteConnection
    Private _bulkTable As String

    ''' <summary>A TYPE_INFO as MS-TDS 2.2.5.6 gives it: the type byte, its length, precision and scale.</summary>
    Private Class TypeInfo
        Public Type As Byte
        Public MaxLength As Integer
        Public Scale As Byte
        Public ReadOnly Property IsPlp As Boolean
            Get
                Return MaxLength = &HFFFF AndAlso (Type = &HE7 OrElse Type = &HA7 OrElse Type = &HA5)
            End Get
        End Property
    End Class

    Public Sub New(client As TcpClient, connectionString As String)
        _client = client
        _stream = client.GetStream()
        _db = New SqliteConnection(connectionString)
    End Sub

    Public Sub Run()
        Try
            _db.Open()
            Do
                Dim type As Byte
                Dim payload As Byte() = ReadMessage(type)
                If payload Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(PreLoginReply())
                    ' Any login is accepted, because the login payload is never read, so user,
                    ' password and database go unchecked; SQL Server authenticates the login
                    ' before it answers.
                    Case &H10 : Send(LoginReply())
                    Case &H1 : Send(RunBatch(payload))
                    Case &H3 : Send(RunRpc(payload))
                    Case &H7 : Send(RunBulkLoad(payload))
                    Case &H6 : Send(Done(&HFD, &H20, -1))
                End Select
            Loop
        Catch ex As IOException
        Finally
            _db.Dispose()
            _client.Close()
        End Try
    End Sub

#Region "Packets"

    ''' <summary>Joins the packets of one message up to the one whose status has EOM (0x01).</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length As Integer = header(2) * 256 + header(3)
            message.Write(ReadExactly(length - 8), 0, length - 8)
            If (header(1) And &H1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = _stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends a reply as tabular-result packets (type 0x04) of at most PacketSize bytes.</summary>
    Private Sub Send(body As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, body.Length - offset)
            Dim last As Boolean = offset + size >= body.Length
            Dim packet(size + 7) As Byte
            packet(0) = &H4
            packet(1) = If(last, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(body, offset, packet, 8, size)
            _stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
    End Sub

#End Region

#Region "Pre-login and login"

    ''' <summary>VERSION, ENCRYPTION (not supported, so nothing is encrypted), INSTOPT, THREADID, MARS.</summary>
    Private Function PreLoginReply() As Byte()
        Dim options As Byte()() = {New Byte() {14, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim out As New MemoryStream()
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            out.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)}, 0, 5)
            offset += options(i).Length
        Next
        out.WriteByte(&HFF)
        For Each value In options
            out.Write(value, 0, value.Length)
        Next
        Return out.ToArray()
    End Function

    Private Function LoginReply() As Byte()
        Dim out As New MemoryStream()
        Dim w As New BinaryWriter(out)
        ' ENVCHANGE: SQL collation (7) and packet size (4).
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + Collation.Length)) : w.Write(CByte(7))
        w.Write(CByte(Collation.Length)) : w.Write(Collation) : w.Write(CByte(0))
        Dim size As String = PacketSize.ToString()
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + 4 * size.Length)) : w.Write(CByte(4))
        WriteBVarChar(w, size) : WriteBVarChar(w, size)
        ' LOGINACK: interface T-SQL, TDS 7.4, program name and version.
        Dim name As String = "NLS SQL Server stand-in"
        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + 2 * name.Length + 4))
        w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
        WriteBVarChar(w, name) : w.Write(New Byte() {14, 0, 0, 0})
        w.Write(Done(&HFD, 0, -1))
        Return out.ToArray()
    End Function

#End Region

#Region "Requests"

    Private Function RunBatch(payload As Byte()) As Byte()
        Dim start As Integer = BitConverter.ToInt32(payload, 0)
        Dim text As String = Encoding.Unicode.GetString(payload, start, payload.Length - start)
        ' SqlBulkCopy announces its rows with "insert bulk <table> (...)"; they follow as a bulk load.
        Dim bulk As Match = Regex.Match(text, "^\s*insert\s+bulk\s+([^\s(]+)", RegexOptions.IgnoreCase)
        If bulk.Success Then
            _bulkTable = Unquote(bulk.Groups(1).Value)
            Return Done(&HFD, 0, -1)
        End If
        Return Execute(text, New List(Of SqliteParameter)(), False)
    End Function

    ''' <summary>sp_executesql (proc id 10) runs its statement with its parameters; a stored
    ''' procedure by name runs as its mirror, the SQLite view of the same name.</summary>
    Private Function RunRpc(payload As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(payload))
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procId As Integer = 0
        Dim procName As String = Nothing
        If nameLength = &HFFFF Then
            procId = r.ReadUInt16()
        Else
            procName = Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2))
        End If
        r.ReadUInt16()
        Dim parameters As New List(Of SqliteParameter)()
        Try
            While r.BaseStream.Position < r.BaseStream.Length
                Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                Dim value As Object = ReadValue(r, ReadTypeInfo(r))
                parameters.Add(New SqliteParameter(name, If(value, DBNull.Value)))
            End While
        Catch ex As NotSupportedException
            Return ErrorReply(ex.Message, True)
        End Try

        If procId = 10 OrElse String.Equals(procName, "sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim statement As String = CStr(parameters(0).Value)
            Return Execute(statement, parameters.Skip(2).ToList(), True)
        End If
        ' The RPC's parameters are dropped here and the view is selected without them, whereas SQL
        ' Server hands them to the procedure it runs.
        Return Execute("SELECT * FROM " & Unquote(procName), New List(Of SqliteParameter)(), True)
    End Function

    ''' <summary>COLMETADATA, then ROW tokens, then DONE: the rows go into the table that the
    ''' "insert bulk" batch named, by the column names of the metadata.</summary>
    Private Function RunBulkLoad(payload As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(payload))
        Dim types As New List(Of TypeInfo)()
        Dim names As New List(Of String)()
        Dim count As Integer = 0
        Try
            Using transaction = _db.BeginTransaction()
                Dim insert As SqliteCommand = Nothing
                Do
                    Dim token As Byte = r.ReadByte()
                    If token = &H81 Then
                        Dim columns As Integer = r.ReadUInt16()
                        For i As Integer = 1 To columns
                            r.ReadUInt32() : r.ReadUInt16()
                            types.Add(ReadTypeInfo(r))
                            names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
                        Next
                        insert = _db.CreateCommand()
                        insert.Transaction = transaction
                        insert.CommandText = "INSERT INTO """ & _bulkTable & """ (""" & String.Join(""", """, names) & """) VALUES (" &
                            String.Join(", ", Enumerable.Range(0, names.Count).Select(Function(i) "@p" & i)) & ")"
                    ElseIf token = &HD1 Then
                        insert.Parameters.Clear()
                        For i As Integer = 0 To types.Count - 1
                            insert.Parameters.AddWithValue("@p" & i, If(ReadValue(r, types(i)), DBNull.Value))
                        Next
                        count += insert.ExecuteNonQuery()
                    Else
                        Exit Do
                    End If
                Loop
                transaction.Commit()
            End Using
        Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is NotSupportedException
            Return ErrorReply(ex.Message, False)
        End Try
        Return Done(&HFD, &H10, count)
    End Function

#End Region

#Region "SQL"

    ''' <summary>Rewrites only what SQLite can't read as it is, runs the SQL and writes each result
    ''' set and the row count. An RPC ends with RETURNSTATUS and DONEPROC.</summary>
    Private Function Execute(sql As String, parameters As List(Of SqliteParameter), isRpc As Boolean) As Byte()
        Dim out As New MemoryStream()
        Dim w As New BinaryWriter(out)
        Dim doneToken As Byte = If(isRpc, CByte(&HFF), CByte(&HFD))
        Try
            Using cmd = _db.CreateCommand()
                cmd.CommandText = Rewrite(sql)
                cmd.Parameters.AddRange(parameters)
                Using reader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then WriteResultSet(w, reader, doneToken)
                    Loop While reader.NextResult()
                    If isRpc Then
                        w.Write(Done(&HFF, If(reader.RecordsAffected >= 0, &H10, 0), reader.RecordsAffected))
                        ' RETURNSTATUS is always 0 here, where SQL Server sends the value the
                        ' procedure returned.
                        w.Write(CByte(&H79)) : w.Write(0)
                        w.Write(Done(&HFE, 0, -1))
                    Else
                        w.Write(Done(&HFD, If(reader.RecordsAffected >= 0, &H10, 0), reader.RecordsAffected))
                    End If
                End Using
            End Using
        Catch ex As SqliteException
            w.Write(ErrorReply(ex.Message, isRpc))
        End Try
        Return out.ToArray()
    End Function

    Private Shared Function Rewrite(sql As String) As String
        sql = Regex.Replace(sql, "\bTRUNCATE\s+TABLE\b", "DELETE FROM", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bGETDATE\(\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        ' @@trancount always reads as 0, where SQL Server gives the number of open transactions.
        sql = Regex.Replace(sql, "@@trancount", "0", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "SET\s+FMTONLY\s+ON\s+(.*?)\s*SET\s+FMTONLY\s+OFF", "$1 LIMIT 0;", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        sql = Regex.Replace(sql, "exec\s+\.\.sp_tablecollations_100\s+N'([^']*)'",
            Function(m) "SELECT cid + 1 AS colid, name, X'" & BitConverter.ToString(Collation).Replace("-", "") &
                "' AS tds_collation_100, 'SQL_Latin1_General_CP1_CI_AS' AS collation_100 FROM pragma_table_info('" &
                Unquote(m.Groups(1).Value.Replace("''", "'")) & "')", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\[?dbo\]?\.", "", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>The last part of a multi-part name, without brackets or schema.</summary>
    Private Shared Function Unquote(name As String) As String
        Dim parts As String() = name.Split("."c)
        Return parts(parts.Length - 1).Trim("["c, "]"c, """"c)
    End Function

    Private Shared Sub WriteResultSet(w As BinaryWriter, reader As SqliteDataReader, doneToken As Byte)
        Dim declared(reader.FieldCount - 1) As String
        For i As Integer = 0 To reader.FieldCount - 1
            declared(i) = reader.GetDataTypeName(i).ToUpperInvariant()
        Next
        Dim rows As New List(Of Object())()
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While

        Dim types(reader.FieldCount - 1) As TypeInfo
        w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim column As Integer = i
            types(i) = ColumnType(declared(i), rows.Select(Function(row) row(column)))
            w.Write(0UI) : w.Write(CUShort(1))
            WriteTypeInfo(w, types(i))
            WriteBVarChar(w, reader.GetName(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To row.Length - 1
                WriteValue(w, types(i), If(TypeOf row(i) Is DBNull, Nothing, row(i)))
            Next
        Next
        w.Write(Done(doneToken, &H11, rows.Count))
    End Sub

    ''' <summary>The TDS type of a column from its declared SQLite type, or from its values.</summary>
    Private Shared Function ColumnType(declared As String, values As IEnumerable(Of Object)) As TypeInfo
        If declared.Contains("CHAR") OrElse declared.Contains("TEXT") Then
            Dim m As Match = Regex.Match(declared, "\((\d+)\)")
            Return New TypeInfo With {.Type = &HE7, .MaxLength = If(m.Success, Math.Min(8000, 2 * CInt(m.Groups(1).Value)), &HFFFF)}
        ElseIf declared = "BIT" Then
            Return New TypeInfo With {.Type = &H68, .MaxLength = 1}
        ElseIf declared.Contains("DATETIME") Then
            Return New TypeInfo With {.Type = &H6F, .MaxLength = 8}
        ElseIf declared.Contains("INT") Then
            Dim wide As Boolean = declared = "BIGINT" OrElse values.Any(Function(v) TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue))
            Return New TypeInfo With {.Type = &H26, .MaxLength = If(wide, 8, 4)}
        ElseIf declared = "REAL" OrElse declared.Contains("FLOA") OrElse declared.Contains("DOUB") Then
            Return New TypeInfo With {.Type = &H6D, .MaxLength = 8}
        ElseIf declared.Contains("BLOB") OrElse declared.Contains("BINARY") Then
            Return New TypeInfo With {.Type = &HA5, .MaxLength = 8000}
        End If
        Return New TypeInfo With {.Type = &HE7, .MaxLength = &HFFFF}
    End Function

#End Region

#Region "Types and values"

    Private Shared Function ReadTypeInfo(r As BinaryReader) As TypeInfo
        Dim t As New TypeInfo With {.Type = r.ReadByte()}
        Select Case t.Type
            Case &H30, &H32 : t.MaxLength = 1
            Case &H34 : t.MaxLength = 2
            Case &H38 : t.MaxLength = 4
            Case &H7F, &H3E, &H3D : t.MaxLength = 8
            Case &H26, &H68, &H6D, &H6F : t.MaxLength = r.ReadByte()
            Case &HE7, &HEF, &HA7, &HAF
                t.MaxLength = r.ReadUInt16()
                r.ReadBytes(5)
            Case &HA5, &HAD : t.MaxLength = r.ReadUInt16()
            Case Else
                ' Parameter or column types outside this list get an error reply, though SQL
                ' Server accepts them.
                Throw New NotSupportedException("The stand-in does not read TDS type 0x" & t.Type.ToString("X2") & ".")
        End Select
        Return t
    End Function

    Private Shared Function ReadValue(r As BinaryReader, t As TypeInfo) As Object
        Dim data As Byte()
        If t.IsPlp Then
            If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
            Dim all As New MemoryStream()
            Do
                Dim chunk As Integer = r.ReadInt32()
                If chunk = 0 Then Exit Do
                all.Write(r.ReadBytes(chunk), 0, chunk)
            Loop
            data = all.ToArray()
        ElseIf t.Type >= &HA5 Then
            Dim length As Integer = r.ReadUInt16()
            If length = &HFFFF Then Return Nothing
            data = r.ReadBytes(length)
        ElseIf t.Type = &H26 OrElse t.Type = &H68 OrElse t.Type = &H6D OrElse t.Type = &H6F Then
            Dim length As Integer = r.ReadByte()
            If length = 0 Then Return Nothing
            data = r.ReadBytes(length)
        Else
            data = r.ReadBytes(t.MaxLength)
        End If

        Select Case t.Type
            Case &HE7, &HEF : Return Encoding.Unicode.GetString(data)
            Case &HA7, &HAF : Return Encoding.Latin1.GetString(data)
            Case &HA5, &HAD : Return data
            Case &H6D, &H3E : Return If(data.Length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
            Case &H6F, &H3D
                Dim value As Date = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(BitConverter.ToUInt32(data, 4) * 10 / 3)
                Return value.ToString("yyyy-MM-dd HH:mm:ss.fff")
            Case Else
                Dim padded(7) As Byte
                Array.Copy(data, padded, data.Length)
                If data.Length < 8 AndAlso t.Type <> &H68 AndAlso t.Type <> &H32 AndAlso t.Type <> &H30 AndAlso (data(data.Length - 1) And &H80) <> 0 Then
                    For i As Integer = data.Length To 7
                        padded(i) = &HFF
                    Next
                End If
                Return BitConverter.ToInt64(padded, 0)
        End Select
    End Function

    Private Shared Sub WriteTypeInfo(w As BinaryWriter, t As TypeInfo)
        w.Write(t.Type)
        If t.Type = &HE7 OrElse t.Type = &HA5 Then
            w.Write(CUShort(t.MaxLength))
            If t.Type = &HE7 Then w.Write(Collation)
        Else
            w.Write(CByte(t.MaxLength))
        End If
    End Sub

    Private Shared Sub WriteValue(w As BinaryWriter, t As TypeInfo, value As Object)
        Dim data As Byte()
        If value Is Nothing Then
            data = Nothing
        ElseIf t.Type = &HE7 Then
            data = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        ElseIf t.Type = &HA5 Then
            data = If(TypeOf value Is Byte(), DirectCast(value, Byte()), Encoding.UTF8.GetBytes(Convert.ToString(value)))
        ElseIf t.Type = &H6D Then
            data = BitConverter.GetBytes(Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture))
        ElseIf t.Type = &H6F Then
            Dim d As Date = Date.Parse(Convert.ToString(value), Globalization.CultureInfo.InvariantCulture)
            Dim day As Date = New Date(1900, 1, 1)
            data = BitConverter.GetBytes(CInt((d.Date - day).TotalDays)).Concat(BitConverter.GetBytes(CUInt(Math.Round((d - d.Date).TotalMilliseconds * 3 / 10)))).ToArray()
        ElseIf t.MaxLength = 8 Then
            data = BitConverter.GetBytes(Convert.ToInt64(value, Globalization.CultureInfo.InvariantCulture))
        ElseIf t.Type = &H68 Then
            data = {CByte(If(Convert.ToInt64(value, Globalization.CultureInfo.InvariantCulture) <> 0, 1, 0))}
        Else
            data = BitConverter.GetBytes(Convert.ToInt32(value, Globalization.CultureInfo.InvariantCulture))
        End If

        If t.IsPlp Then
            If data Is Nothing Then
                w.Write(ULong.MaxValue)
            Else
                w.Write(CULng(data.Length))
                If data.Length > 0 Then w.Write(data.Length) : w.Write(data)
                w.Write(0)
            End If
        ElseIf t.Type = &HE7 OrElse t.Type = &HA5 Then
            If data Is Nothing Then
                w.Write(UShort.MaxValue)
            Else
                w.Write(CUShort(Math.Min(data.Length, t.MaxLength)))
                w.Write(data, 0, Math.Min(data.Length, t.MaxLength))
            End If
        ElseIf data Is Nothing Then
            w.Write(CByte(0))
        Else
            w.Write(CByte(data.Length)) : w.Write(data)
        End If
    End Sub

    Private Shared Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF): status, command and row count.</summary>
    Private Shared Function Done(token As Byte, status As Integer, count As Long) As Byte()
        Dim out As New MemoryStream()
        Dim w As New BinaryWriter(out)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(0)) : w.Write(Math.Max(0L, count))
        Return out.ToArray()
    End Function

    ''' <summary>An ERROR token with the message (class 16, so the client throws), then DONE_ERROR.</summary>
    Private Shared Function ErrorReply(message As String, isRpc As Boolean) As Byte()
        Dim body As New MemoryStream()
        Dim b As New BinaryWriter(body)
        b.Write(50000) : b.Write(CByte(1)) : b.Write(CByte(16))
        b.Write(CUShort(message.Length)) : b.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(b, "") : WriteBVarChar(b, "") : b.Write(1)
        Dim out As New MemoryStream()
        Dim w As New BinaryWriter(out)
        w.Write(CByte(&HAA)) : w.Write(CUShort(body.Length)) : w.Write(body.ToArray())
        If isRpc Then
            w.Write(Done(&HFF, &H2, -1))
            w.Write(CByte(&H79)) : w.Write(0)
            w.Write(Done(&HFE, &H2, -1))
        Else
            w.Write(Done(&HFD, &H2, -1))
        End If
        Return out.ToArray()
    End Function

#End Region

End Class
