' Stand-in for SQL Server, not SQL Server: it speaks enough TDS 7.4 on 127.0.0.1 for Mono's SqlClient and
' hands each statement, and each procedure body with its parameters bound, to SQLite. One database file per
' Initial Catalog, created from the project's schema (src/Schema.sql). Only the T-SQL forms the project sends
' are rewritten. Usage: SqlServerStandIn.exe <port> <schema.sql> <data folder>
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Module SqlServerStandIn

    Private ReadOnly Tables As New List(Of String)
    Private ReadOnly Procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly ProcedureParams As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private DataFolder As String
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly Ignore As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Sub Main(args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 14330)
        LoadSchema(If(args.Length > 1, args(1), "Schema.sql"))
        DataFolder = If(args.Length > 2, args(2), "data")
        Directory.CreateDirectory(DataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:{0}, data in {1}", port, Path.GetFullPath(DataFolder))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New Session(client)
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub LoadSchema(fileName As String)
        Dim text = Regex.Replace(File.ReadAllText(fileName), "--[^\n]*", "")
        For Each part In Regex.Split(text, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim m = Regex.Match(part.Trim(), "^CREATE\s+PROC(?:EDURE)?\s+(?:dbo\.)?(\w+)(.*?)\bAS\b(.*)$", Ignore)
            If m.Success Then
                Procedures(m.Groups(1).Value) = m.Groups(3).Value
                ProcedureParams(m.Groups(1).Value) = (From p As Match In Regex.Matches(m.Groups(2).Value, "@\w+") Select p.Value).ToList()
            ElseIf part.Trim().Length > 0 Then
                Tables.Add(ToSqlite(part))
            End If
        Next
    End Sub

    ''' <summary>The T-SQL forms the project sends, in SQLite's form; date literals take the form of date parameters.</summary>
    Friend Function ToSqlite(sql As String) As String
        sql = Regex.Replace(sql, "\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT", Ignore)
        sql = Regex.Replace(sql, "\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", Ignore)
        sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f','now','localtime')", Ignore)
        sql = Regex.Replace(sql, "'(True|False)'", Function(b) If(b.Groups(1).Value.ToUpperInvariant() = "TRUE", "1", "0"), Ignore)
        sql = Regex.Replace(sql, "'(\d{4}-\d{2}-\d{2}(?:[ T]\d{2}:\d{2}(?::\d{2}(?:\.\d+)?)?)?)'", Function(d) "'" & CStr(ToSqliteValue(Date.Parse(d.Groups(1).Value, Inv))) & "'")
        Dim top = Regex.Match(sql, "^\s*DELETE\s+TOP\s*\(([^)]+)\)\s+(?:FROM\s+)?(\w+)\s+WHERE\s+(.*)$", Ignore)
        If top.Success Then
            sql = String.Format("DELETE FROM {1} WHERE rowid IN (SELECT rowid FROM {1} WHERE {2} LIMIT {0})",
                                top.Groups(1).Value, top.Groups(2).Value, top.Groups(3).Value.Trim())
        End If
        Return sql
    End Function

    Private Enum Kind
        Int4
        Int8
        Bit
        Float
        DateTime
        Time
        NVarChar
    End Enum

    Private Class RpcParam
        Public Name As String
        Public IsOutput As Boolean
        Public TypeInfo As Byte()
        Public Value As Object
    End Class

    Private Class Session
        Private ReadOnly Client As TcpClient
        Private ReadOnly Stream As NetworkStream
        Private PacketSize As Integer = 4096
        Private Db As SqliteConnection
        Private TransactionId As Long
        Private RowCount As Long

        Public Sub New(client As TcpClient)
            Me.Client = client
            Stream = client.GetStream()
        End Sub

        Public Sub Run()
            Try
                Do
                    Dim type As Byte
                    Dim data = ReadMessage(type)
                    If data Is Nothing Then Exit Do
                    Select Case type
                        ' The pre-login reply is the same fixed bytes whatever options the client
                        ' sent, whereas SQL Server answers according to them.
                        Case &H12 : Send(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10 : Send(Login(data))
                        Case &H1 : Send(Batch(data))
                        Case &H3 : Send(Rpc(data))
                        Case &HE : Send(TransactionRequest(data))
                        Case Else : Send(Done(&HFD, 0, 0, 0))
                    End Select
                Loop
            Catch ex As IOException
            Catch ex As SocketException
            Catch ex As Exception
                Console.Error.WriteLine(ex)
            Finally
                Client.Close()
                If Db IsNot Nothing Then Db.Dispose()
            End Try
        End Sub

        Private Function ReadExact(count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim read As Integer = 0
            Do While read < count
                Dim n = Stream.Read(buffer, read, count - read)
                If n = 0 Then Return Nothing
                read += n
            Loop
            Return buffer
        End Function

        ''' <summary>One message: its packets up to the one with status bit 0x01.</summary>
        Private Function ReadMessage(ByRef type As Byte) As Byte()
            Dim message As New MemoryStream()
            Do
                Dim header = ReadExact(8)
                If header Is Nothing Then Return Nothing
                type = header(0)
                Dim body = ReadExact(header(2) * 256 + header(3) - 8)
                If body Is Nothing Then Return Nothing
                message.Write(body, 0, body.Length)
                If (header(1) And 1) = 1 Then Return message.ToArray()
            Loop
        End Function

        Private Sub Send(payload As Byte())
            Dim chunk = PacketSize - 8
            Dim offset As Integer = 0
            Dim packetId As Integer = 1
            Do
                Dim size = Math.Min(chunk, payload.Length - offset)
                Dim last = offset + size >= payload.Length
                Dim packet(size + 7) As Byte
                packet(0) = 4
                packet(1) = If(last, CByte(1), CByte(0))
                packet(2) = CByte((size + 8) >> 8)
                packet(3) = CByte((size + 8) And &HFF)
                packet(6) = CByte(packetId And &HFF)
                Buffer.BlockCopy(payload, offset, packet, 8, size)
                Stream.Write(packet, 0, packet.Length)
                offset += size
                packetId += 1
                If last Then Exit Do
            Loop
        End Sub

        ''' <summary>
        ''' Any user name and password are accepted here, unlike SQL Server, which checks them.
        ''' </summary>
        Private Function Login(data As Byte()) As Byte()
            PacketSize = Math.Max(512, BitConverter.ToInt32(data, 8))
            Dim database = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), BitConverter.ToUInt16(data, 70) * 2)
            If database = "" Then database = "master"
            Dim fileName = Path.Combine(DataFolder, database & ".db")
            ' A catalog that has no file yet is created with the schema's tables at its first
            ' login, whereas SQL Server refuses a login to a database that does not exist.
            Dim isNew = Not File.Exists(fileName)
            Db = New SqliteConnection("Data Source=" & fileName & ";Version=3")
            Db.Open()
            NonQuery("PRAGMA busy_timeout = 10000")
            If isNew Then
                For Each table In Tables
                    NonQuery(table)
                Next
            End If
            Dim w As New BinaryWriter(New MemoryStream())
            w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
            Dim envDb = BVarChar(database)
            w.Write(CByte(&HE3)) : w.Write(CUShort(1 + envDb.Length + 1)) : w.Write(CByte(1)) : w.Write(envDb) : w.Write(CByte(0))
            Dim program = BVarChar("SQL Server stand-in")
            w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + program.Length + 4))
            w.Write(New Byte() {1, &H74, 0, 0, 4}) : w.Write(program) : w.Write(New Byte() {15, 0, 7, &HD0})
            w.Write(Done(&HFD, 0, 0, 0))
            Return DirectCast(w.BaseStream, MemoryStream).ToArray()
        End Function

        Private Sub NonQuery(sql As String)
            Using cmd As New SqliteCommand(sql, Db)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Function Batch(data As Byte()) As Byte()
            Dim start = BitConverter.ToInt32(data, 0)
            Dim w As New BinaryWriter(New MemoryStream())
            Dim ok = Execute(Encoding.Unicode.GetString(data, start, data.Length - start),
                             New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), &HFD, w)
            w.Write(Done(&HFD, If(ok, 0, 2), 0, 0))
            Return DirectCast(w.BaseStream, MemoryStream).ToArray()
        End Function

        Private Function TransactionRequest(data As Byte()) As Byte()
            Dim request = BitConverter.ToUInt16(data, BitConverter.ToInt32(data, 0))
            Dim w As New BinaryWriter(New MemoryStream())
            Dim descriptor(8) As Byte
            descriptor(0) = 8
            Select Case request
                Case 5
                    NonQuery("BEGIN")
                    TransactionId += 1
                    Buffer.BlockCopy(BitConverter.GetBytes(TransactionId), 0, descriptor, 1, 8)
                    w.Write(CByte(&HE3)) : w.Write(CUShort(11)) : w.Write(CByte(8)) : w.Write(descriptor) : w.Write(CByte(0))
                Case 7, 8
                    NonQuery(If(request = 7, "COMMIT", "ROLLBACK"))
                    Buffer.BlockCopy(BitConverter.GetBytes(TransactionId), 0, descriptor, 1, 8)
                    w.Write(CByte(&HE3)) : w.Write(CUShort(11)) : w.Write(CByte(If(request = 7, 9, 10))) : w.Write(CByte(0)) : w.Write(descriptor)
            End Select
            w.Write(Done(&HFD, 0, 0, 0))
            Return DirectCast(w.BaseStream, MemoryStream).ToArray()
        End Function

        ''' <summary>An RPC: sp_executesql (ProcID 10) or a procedure of the schema, called by name.</summary>
        Private Function Rpc(data As Byte()) As Byte()
            Dim p = BitConverter.ToInt32(data, 0)
            Dim nameLength = BitConverter.ToUInt16(data, p) : p += 2
            Dim procName As String
            If nameLength = &HFFFF Then
                procName = "#" & BitConverter.ToUInt16(data, p) : p += 2
            Else
                procName = Encoding.Unicode.GetString(data, p, nameLength * 2) : p += nameLength * 2
            End If
            p += 2
            Dim params As New List(Of RpcParam)
            Do While p < data.Length AndAlso data(p) <> &H80 AndAlso data(p) <> &HFF
                Dim prm As New RpcParam With {.Name = Encoding.Unicode.GetString(data, p + 1, data(p) * 2)}
                p += 1 + data(p) * 2
                prm.IsOutput = (data(p) And 1) = 1 : p += 1
                prm.Value = ReadValue(data, p, prm.TypeInfo)
                If Not prm.Name.StartsWith("@") AndAlso prm.Name <> "" Then prm.Name = "@" & prm.Name
                params.Add(prm)
            Loop

            Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim body As String = Nothing
            If procName = "#10" Then
                body = CStr(params(0).Value)
                params.RemoveRange(0, Math.Min(2, params.Count))
            Else
                procName = Regex.Replace(procName, "^(dbo\.)", "", RegexOptions.IgnoreCase)
                ' An unknown procedure reaches the client as SQLite's error about the invented
                ' statement, not as SQL Server's own error for a missing procedure.
                If Not Procedures.TryGetValue(procName, body) Then body = "SELECT RAISERROR_no_such_procedure_" & procName
                ' A declared parameter the caller leaves out is bound as NULL, whereas SQL Server
                ' rejects a call that omits a parameter without a default.
                For Each declared In If(ProcedureParams.ContainsKey(procName), ProcedureParams(procName), New List(Of String))
                    vars(declared) = Nothing
                Next
            End If
            For Each prm In params
                vars(prm.Name) = prm.Value
            Next

            Dim w As New BinaryWriter(New MemoryStream())
            Dim ok = Execute(body, vars, &HFF, w)
            If ok Then
                ' The return status sent is always 0, whereas SQL Server sends the value the
                ' procedure returns.
                w.Write(CByte(&H79)) : w.Write(0)
                For i = 0 To params.Count - 1
                    If params(i).IsOutput Then WriteReturnValue(w, i, params(i), vars(params(i).Name))
                Next
            End If
            w.Write(Done(&HFE, If(ok, 0, 2), &HE0, 0))
            Return DirectCast(w.BaseStream, MemoryStream).ToArray()
        End Function

        ''' <summary>Runs each statement; False after an error, which is written as an ERROR token.</summary>
        Private Function Execute(text As String, vars As Dictionary(Of String, Object), doneToken As Byte, w As BinaryWriter) As Boolean
            Dim statements = From s In Regex.Split(text, ";|(?=\bSELECT\s+@\w+\s*=)", RegexOptions.IgnoreCase)
                             Where s.Trim().Length > 0 Select s.Trim()
            Try
                For Each statement In statements
                    ' @@ROWCOUNT is understood only in this exact statement form; any other use of
                    ' it goes to SQLite as it stands, unlike SQL Server, which accepts it
                    ' anywhere.
                    Dim assign = Regex.Match(statement, "^SELECT\s+(@\w+)\s*=\s*@@ROWCOUNT$", RegexOptions.IgnoreCase)
                    If assign.Success Then
                        vars(assign.Groups(1).Value) = CInt(RowCount)
                        Continue For
                    End If
                    Using cmd As New SqliteCommand(ToSqlite(statement), Db)
                        For Each name As Match In Regex.Matches(cmd.CommandText, "@\w+")
                            If Not cmd.Parameters.Contains(name.Value) Then
                                cmd.Parameters.AddWithValue(name.Value, ToSqliteValue(If(vars.ContainsKey(name.Value), vars(name.Value), Nothing)))
                            End If
                        Next
                        If statement.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                            Using reader = cmd.ExecuteReader()
                                RowCount = WriteResultSet(reader, w)
                            End Using
                            w.Write(Done(doneToken, &H11, &HC1, RowCount))
                        Else
                            RowCount = cmd.ExecuteNonQuery()
                            Dim verb = statement.Split(" "c)(0).ToUpperInvariant()
                            w.Write(Done(doneToken, &H11, If(verb = "INSERT", &HC3, If(verb = "DELETE", &HC4, &HC5)), RowCount))
                        End If
                    End Using
                Next
                Return True
            Catch ex As Exception
                Dim message = UsVarChar(ex.Message)
                Dim server = BVarChar("standin")
                w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + message.Length + server.Length + 1 + 4))
                ' Every failure is reported with number 50000, state 1 and class 16, whatever went
                ' wrong, whereas SQL Server sends each error's own number and severity.
                w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16)) : w.Write(message) : w.Write(server) : w.Write(CByte(0)) : w.Write(1)
                Return False
            End Try
        End Function

        Private Function WriteResultSet(reader As SqliteDataReader, w As BinaryWriter) As Long
            Dim rows As New List(Of Object())
            Do While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                For i = 0 To reader.FieldCount - 1
                    values(i) = reader.GetValue(i)
                Next
                rows.Add(values)
            Loop
            Dim kinds(reader.FieldCount - 1) As Kind
            w.Write(CByte(&H81)) : w.Write(CUShort(reader.FieldCount))
            For i = 0 To reader.FieldCount - 1
                kinds(i) = KindOf(reader.GetDataTypeName(i), From r In rows Select r(i))
                w.Write(0) : w.Write(CUShort(9)) : w.Write(TypeInfo(kinds(i))) : w.Write(BVarChar(reader.GetName(i)))
            Next
            For Each row In rows
                w.Write(CByte(&HD1))
                For i = 0 To row.Length - 1
                    w.Write(Encode(kinds(i), row(i)))
                Next
            Next
            Return rows.Count
        End Function

        Private Sub WriteReturnValue(w As BinaryWriter, ordinal As Integer, prm As RpcParam, value As Object)
            Dim kind As Kind
            Select Case prm.TypeInfo(0)
                Case &H26 : kind = If(prm.TypeInfo(1) = 8, Kind.Int8, Kind.Int4)
                Case &H68 : kind = Kind.Bit
                Case &H6D : kind = Kind.Float
                Case &H6F : kind = Kind.DateTime
                Case Else : kind = Kind.NVarChar
            End Select
            w.Write(CByte(&HAC)) : w.Write(CUShort(ordinal)) : w.Write(BVarChar(prm.Name)) : w.Write(CByte(1))
            w.Write(0) : w.Write(CUShort(9)) : w.Write(prm.TypeInfo) : w.Write(Encode(kind, value))
        End Sub
    End Class

    Private Function Done(token As Byte, status As Integer, curCmd As Integer, count As Long) As Byte()
        Dim bytes(12) As Byte
        bytes(0) = token
        Buffer.BlockCopy(BitConverter.GetBytes(CUShort(status)), 0, bytes, 1, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(CUShort(curCmd)), 0, bytes, 3, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(count), 0, bytes, 5, 8)
        Return bytes
    End Function

    Private Function BVarChar(s As String) As Byte()
        Dim text = Encoding.Unicode.GetBytes(s)
        Dim bytes(text.Length) As Byte
        bytes(0) = CByte(s.Length)
        text.CopyTo(bytes, 1)
        Return bytes
    End Function

    Private Function UsVarChar(s As String) As Byte()
        Return BitConverter.GetBytes(CUShort(s.Length)).Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    ''' <summary>The column's TDS type: from its declared type, else from its values.</summary>
    Private Function KindOf(declared As String, values As IEnumerable(Of Object)) As Kind
        declared = If(declared, "").ToUpperInvariant()
        If declared.Contains("BIGINT") Then Return Kind.Int8
        If declared.Contains("INT") Then Return Kind.Int4
        If declared.Contains("BIT") OrElse declared.Contains("BOOL") Then Return Kind.Bit
        If declared.Contains("DATE") Then Return Kind.DateTime
        If declared.Contains("TIME") Then Return Kind.Time
        If declared.Contains("FLOA") OrElse declared.Contains("REAL") OrElse declared.Contains("DOUB") OrElse declared.Contains("NUMERIC") OrElse declared.Contains("DECIMAL") Then Return Kind.Float
        If declared.Contains("CHAR") OrElse declared.Contains("TEXT") Then Return Kind.NVarChar
        ' A column whose declared type matches none of the names above is typed from its values,
        ' so one holding only NULLs goes out as nvarchar, whereas SQL Server sends the column's
        ' own type.
        Dim present = values.Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
        If present.Count = 0 Then Return Kind.NVarChar
        If present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer) Then
            Return If(present.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), Kind.Int4, Kind.Int8)
        End If
        If present.All(Function(v) TypeOf v Is Double OrElse TypeOf v Is Decimal) Then Return Kind.Float
        If present.All(Function(v) TypeOf v Is Boolean) Then Return Kind.Bit
        If present.All(Function(v) TypeOf v Is Date) Then Return Kind.DateTime
        Return Kind.NVarChar
    End Function

    Private Function TypeInfo(kind As Kind) As Byte()
        Select Case kind
            Case Kind.Int4 : Return {&H26, 4}
            Case Kind.Int8 : Return {&H26, 8}
            Case Kind.Bit : Return {&H68, 1}
            Case Kind.Float : Return {&H6D, 8}
            Case Kind.DateTime : Return {&H6F, 8}
            Case Kind.Time : Return {&H29, 7}
            Case Else : Return {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}
        End Select
    End Function

    Private Function Encode(kind As Kind, value As Object) As Byte()
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return If(kind = Kind.NVarChar, New Byte() {&HFF, &HFF}, New Byte() {0})
        Select Case kind
            Case Kind.Int4 : Return New Byte() {4}.Concat(BitConverter.GetBytes(Convert.ToInt32(value, Inv))).ToArray()
            Case Kind.Int8 : Return New Byte() {8}.Concat(BitConverter.GetBytes(Convert.ToInt64(value, Inv))).ToArray()
            Case Kind.Bit : Return {1, If(ToBoolean(value), CByte(1), CByte(0))}
            Case Kind.Float : Return New Byte() {8}.Concat(BitConverter.GetBytes(Convert.ToDouble(value, Inv))).ToArray()
            Case Kind.DateTime
                Dim d As Date = If(TypeOf value Is Date, CDate(value), Date.Parse(CStr(value), Inv))
                Dim days = CInt((d.Date - New Date(1900, 1, 1)).TotalDays)
                Dim ticks = CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                Return New Byte() {8}.Concat(BitConverter.GetBytes(days)).Concat(BitConverter.GetBytes(ticks)).ToArray()
            Case Kind.Time
                Dim t As TimeSpan = If(TypeOf value Is Date, CDate(value).TimeOfDay, TimeSpan.Parse(CStr(value), Inv))
                Return New Byte() {5}.Concat(BitConverter.GetBytes(t.Ticks).Take(5)).ToArray()
            Case Else
                Dim text = Encoding.Unicode.GetBytes(If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv), Convert.ToString(value, Inv)))
                Return BitConverter.GetBytes(CUShort(text.Length)).Concat(text).ToArray()
        End Select
    End Function

    Private Function ToBoolean(value As Object) As Boolean
        If TypeOf value Is String Then Return CStr(value) = "1" OrElse String.Equals(CStr(value), "True", StringComparison.OrdinalIgnoreCase)
        Return Convert.ToBoolean(value, Inv)
    End Function

    ''' <summary>A parameter value as SQLite stores it: dates and times as sortable text, bits as 0 or 1.</summary>
    Private Function ToSqliteValue(value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
        If TypeOf value Is TimeSpan Then Return CType(value, TimeSpan).ToString("hh\:mm\:ss", Inv)
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        If TypeOf value Is Decimal Then Return CDbl(value)
        Return value
    End Function

    ''' <summary>Reads one TYPE_INFO and value of an RPC parameter.</summary>
    Private Function ReadValue(d As Byte(), ByRef p As Integer, ByRef typeInfo As Byte()) As Object
        Dim start = p
        Dim type = d(p) : p += 1
        Dim maxLength As Integer = 0
        Dim scale As Integer = 0
        Select Case type
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24 : p += 1
            Case &H6A, &H6C : scale = d(p + 2) : p += 3
            Case &HE7, &HEF, &HA7, &HAF : maxLength = BitConverter.ToUInt16(d, p) : p += 7
            Case &HA5, &HAD : maxLength = BitConverter.ToUInt16(d, p) : p += 2
            Case &H29, &H2A, &H2B : scale = d(p) : p += 1
        End Select
        typeInfo = d.Skip(start).Take(p - start).ToArray()
        Select Case type
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim raw As New MemoryStream()
                If maxLength = &HFFFF Then
                    If BitConverter.ToUInt64(d, p) = ULong.MaxValue Then p += 8 : Return Nothing
                    p += 8
                    Do
                        Dim chunk = BitConverter.ToInt32(d, p) : p += 4
                        If chunk = 0 Then Exit Do
                        raw.Write(d, p, chunk) : p += chunk
                    Loop
                Else
                    Dim length = BitConverter.ToUInt16(d, p) : p += 2
                    If length = &HFFFF Then Return Nothing
                    raw.Write(d, p, length) : p += length
                End If
                If type = &HA5 OrElse type = &HAD Then Return raw.ToArray()
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Default).GetString(raw.ToArray())
        End Select
        Dim n = d(p) : p += 1
        If n = 0 Then Return Nothing
        Dim v = d.Skip(p).Take(n).ToArray()
        p += n
        Select Case type
            Case &H26
                Select Case n
                    Case 1 : Return CInt(v(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(v, 0))
                    Case 4 : Return BitConverter.ToInt32(v, 0)
                    Case Else : Return BitConverter.ToInt64(v, 0)
                End Select
            Case &H68 : Return v(0) <> 0
            Case &H6D : Return If(n = 8, BitConverter.ToDouble(v, 0), CDbl(BitConverter.ToSingle(v, 0)))
            Case &H6F
                If n = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) / 0.3))
            Case &H6A, &H6C
                Dim mantissa As Decimal = 0
                For i = n - 1 To 1 Step -1
                    mantissa = mantissa * 256 + v(i)
                Next
                Return If(v(0) = 1, 1, -1) * mantissa / CDec(Math.Pow(10, scale))
            Case &H29
                Return TimeSpan.FromTicks(ReadLittleEndian(v, 0, n) * CLng(Math.Pow(10, 7 - scale)))
            Case &H2A, &H28
                Dim dayBytes = If(type = &H28, 0, n - 3)
                Dim day = New Date(1, 1, 1).AddDays(ReadLittleEndian(v, dayBytes, 3))
                If type = &H28 Then Return day
                Return day.AddTicks(ReadLittleEndian(v, 0, dayBytes) * CLng(Math.Pow(10, 7 - scale)))
        End Select
        Return v
    End Function

    Private Function ReadLittleEndian(v As Byte(), offset As Integer, count As Integer) As Long
        Dim result As Long = 0
        For i = offset + count - 1 To offset Step -1
            result = result * 256 + v(i)
        Next
        Return result
    End Function

End Module
