' Stand-in for SQL Server, not the real server: it speaks as much TDS 7.4 as System.Data.SqlClient needs
' for what Orm.Data calls (pre-login, login, SQL batches, sp_executesql, transactions) and hands every
' statement on to a SQLite file through Microsoft.Data.Sqlite. Sign-in is not rebuilt: any user is let in.
' Start: dotnet run --project stubs/SqlServer -- PORT FILE   (listens on 127.0.0.1 only)

Public Module Program

    Public Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer PORT SQLITE_FILE")
            Environment.Exit(2)
        End If
        Dim server As New TdsServer(Integer.Parse(args(0)), args(1))
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & server.Port & ", data in " & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module

''' <summary>
''' Listens on 127.0.0.1 and serves each client connection on a thread and a SQLite connection of its own.
''' </summary>
Public Class TdsServer

    Private ReadOnly _listener As TcpListener
    Private ReadOnly _dbFile As String

    ''' <summary>Port 0 takes a free port; Port tells which once started.</summary>
    Public Sub New(port As Integer, dbFile As String)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _dbFile = dbFile
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        _listener.Start()
        Using db = OpenSqlite(_dbFile)
            Exec(db, "PRAGMA journal_mode=WAL")
        End Using
        Dim acceptLoop As New Thread(Sub()
                                         Do
                                             Dim client = _listener.AcceptTcpClient()
                                             ' Every connection opens the one SQLite file given at
                                             ' start, and the database named in the login is never
                                             ' read, so all databases share one set of tables; SQL
                                             ' Server keeps each named database apart.
                                             Dim session As New TdsSession(client, OpenSqlite(_dbFile))
                                             Dim t As New Thread(AddressOf session.Serve) With {.IsBackground = True}
                                             t.Start()
                                         Loop
                                     End Sub) With {.IsBackground = True}
        acceptLoop.Start()
    End Sub

    Private Shared Function OpenSqlite(file As String) As SqliteConnection
        Dim conn As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = file, .Pooling = False}.ToString())
        conn.Open()
        Return conn
    End Function

    Friend Shared Sub Exec(db As SqliteConnection, sql As String)
        Using cmd = db.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class

''' <summary>
''' One client connection: reads TDS messages, answers each with a whole reply built in memory.
''' </summary>
Friend Class TdsSession

    Private Const PRELOGIN As Byte = &H12, LOGIN7 As Byte = &H10, SQLBATCH As Byte = &H1, RPC As Byte = &H3, TRANSMGR As Byte = &HE
    Private Const DONE_MORE As UShort = &H1, DONE_ERROR As UShort = &H2, DONE_COUNT As UShort = &H10
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    ' SQLite has no INFORMATION_SCHEMA: this query stands for INFORMATION_SCHEMA.TABLES.
    Private Const TablesView As String = "(SELECT 'main' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, " &
        "'BASE TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%')"

    Private ReadOnly _client As TcpClient
    Private ReadOnly _db As SqliteConnection
    Private _packetSize As Integer = 4096
    Private _transaction As Long = 0

    Public Sub New(client As TcpClient, db As SqliteConnection)
        _client = client
        _db = db
    End Sub

    Public Sub Serve()
        Using client As TcpClient = _client, db As SqliteConnection = _db
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case PRELOGIN
                            ' ENCRYPTION option only: 0x02, encryption not supported.
                            Send(stream, New Byte() {&H1, &H0, &H6, &H0, &H1, &HFF, &H2})
                        Case LOGIN7
                            Send(stream, LoginReply())
                            _packetSize = BitConverter.ToInt32(message, 8)
                        Case SQLBATCH
                            Dim headers = BitConverter.ToInt32(message, 0)
                            Send(stream, Run(Encoding.Unicode.GetString(message, headers, message.Length - headers), Nothing))
                        Case RPC
                            Send(stream, RunRpc(message))
                        Case TRANSMGR
                            Send(stream, RunTransaction(message))
                        Case Else
                            Send(stream, ErrorReply("TDS message type " & type & " is not supported by the stand-in"))
                    End Select
                Loop
            Catch ex As Exception
                ' The client went away, or sent what the stand-in does not read: the connection ends.
            End Try
        End Using
    End Sub

    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            type = header(0)
            Dim payload((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not ReadFull(stream, payload) Then Return Nothing
            body.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Shared Function ReadFull(stream As Stream, buffer As Byte()) As Boolean
        Dim read = 0
        While read < buffer.Length
            Dim n = stream.Read(buffer, read, buffer.Length - read)
            If n = 0 Then Return False
            read += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply (type 0x04) cut into packets of the size that the login asked for.</summary>
    Private Sub Send(stream As Stream, payload As Byte())
        Dim pos = 0
        Dim packetId = 1
        Do
            Dim n = Math.Min(_packetSize - 8, payload.Length - pos)
            Dim last = pos + n >= payload.Length
            Dim length = n + 8
            Dim packet(length - 1) As Byte
            packet(0) = &H4
            packet(1) = If(last, 1, 0)
            packet(2) = CByte(length >> 8)
            packet(3) = CByte(length And &HFF)
            packet(6) = CByte(packetId)
            Array.Copy(payload, pos, packet, 8, n)
            stream.Write(packet, 0, length)
            pos += n
            packetId = (packetId + 1) Mod 256
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

    Private Shared Function LoginReply() As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        ' ENVCHANGE type 7: the collation that RPC parameters carry.
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + Collation.Length))
        w.Write(New Byte() {7, CByte(Collation.Length)})
        w.Write(Collation)
        w.Write(CByte(0))
        Dim program = "SqlServerStandIn"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + program.Length * 2 + 4))
        w.Write(New Byte() {1, &H74, 0, 0, &H4})
        WriteBVarChar(w, program)
        w.Write(New Byte() {&HF, 0, &H7, &HD0})
        WriteDone(w, 0, 0, 0)
        Return ms.ToArray()
    End Function

    ''' <summary>sp_executesql: the statement, its declarations, then its NVARCHAR parameters.</summary>
    Private Function RunRpc(message As Byte()) As Byte()
        Try
            Dim pos = BitConverter.ToInt32(message, 0)
            Dim nameLength = BitConverter.ToUInt16(message, pos)
            If nameLength <> &HFFFF OrElse BitConverter.ToUInt16(message, pos + 2) <> 10 Then
                Throw New NotSupportedException("only sp_executesql is supported by the stand-in")
            End If
            pos += 6
            Dim values As New List(Of KeyValuePair(Of String, Object))
            While pos < message.Length
                Dim name = Encoding.Unicode.GetString(message, pos + 1, message(pos) * 2)
                pos += 1 + message(pos) * 2 + 1
                If message(pos) <> &HE7 OrElse BitConverter.ToUInt16(message, pos + 1) = &HFFFF Then
                    Throw New NotSupportedException("parameter type " & message(pos) & " is not supported by the stand-in")
                End If
                pos += 1 + 2 + Collation.Length
                Dim length = BitConverter.ToUInt16(message, pos)
                pos += 2
                If length = &HFFFF Then
                    values.Add(New KeyValuePair(Of String, Object)(name, DBNull.Value))
                Else
                    values.Add(New KeyValuePair(Of String, Object)(name, Encoding.Unicode.GetString(message, pos, length)))
                    pos += length
                End If
            End While
            ' The second parameter, the declarations, is skipped, so each value reaches SQLite as
            ' text or DBNull and is not converted to the type declared for it, as SQL Server does.
            Return Run(CStr(values(0).Value), values.Skip(2))
        Catch ex As NotSupportedException
            Return ErrorReply(ex.Message)
        End Try
    End Function

    ''' <summary>Runs a batch on SQLite and builds the whole reply: each result, then a DONE with the row count.</summary>
    Private Function Run(sql As String, parameters As IEnumerable(Of KeyValuePair(Of String, Object))) As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        ' A schema-only read (FillSchema) wraps its query in SET FMTONLY ON ... OFF: answer it with the columns alone.
        Dim schemaOnly = Regex.IsMatch(sql, "SET FMTONLY ON", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "SET (FMTONLY|NO_BROWSETABLE) (ON|OFF);?", "", RegexOptions.IgnoreCase)
        Try
            Using cmd = _db.CreateCommand()
                ' In this view TABLE_CATALOG is always 'main' and TABLE_SCHEMA always 'dbo',
                ' whatever the database and schema; SQL Server reports the real ones.
                cmd.CommandText = Regex.Replace(sql, "INFORMATION_SCHEMA\.TABLES", TablesView, RegexOptions.IgnoreCase)
                If parameters IsNot Nothing Then
                    For Each p In parameters
                        cmd.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                End If
                Using reader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then WriteResult(w, reader, schemaOnly)
                    Loop While reader.NextResult()
                    Dim verb = Regex.Match(sql, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
                    Dim command As UShort = If(verb = "INSERT", &HC3US, If(verb = "DELETE", &HC4US, If(verb = "UPDATE", &HC5US, 0US)))
                    ' RecordsAffected is stale after DDL: it counts for INSERT, UPDATE and DELETE alone.
                    If command <> 0 Then WriteDone(w, DONE_COUNT, command, reader.RecordsAffected) Else WriteDone(w, 0, 0, 0)
                End Using
            End Using
            Return ms.ToArray()
        Catch ex As Exception
            Return ErrorReply(ex.Message)
        End Try
    End Function

    ''' <summary>COLMETADATA, the rows and a DONE; types follow the declared column type, or the values of an expression.</summary>
    Private Shared Sub WriteResult(w As BinaryWriter, reader As SqliteDataReader, schemaOnly As Boolean)
        Dim count = reader.FieldCount
        Dim schema = reader.GetSchemaTable()
        Dim declared(count - 1) As String
        For i = 0 To count - 1
            Dim baseName = schema.Rows(i)("BaseColumnName")
            declared(i) = If(IsDBNull(baseName) OrElse CStr(baseName) = "", Nothing, reader.GetDataTypeName(i).ToUpperInvariant())
        Next
        Dim rows As New List(Of Object())
        While Not schemaOnly AndAlso reader.Read()
            Dim values(count - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While

        Dim kinds(count - 1) As Char
        For i = 0 To count - 1
            Dim t = declared(i)
            If t Is Nothing Then
                Dim column = i
                Dim sample = rows.Select(Function(r) r(column)).FirstOrDefault(Function(v) Not IsDBNull(v))
                kinds(i) = If(TypeOf sample Is Long, "L"c, If(TypeOf sample Is Double, "F"c, "S"c))
            ElseIf t.Contains("BIGINT") Then
                kinds(i) = "L"c
            ElseIf t.Contains("INT") Then
                kinds(i) = "I"c
            ElseIf t.Contains("FLOAT") OrElse t.Contains("REAL") OrElse t.Contains("DOUBLE") Then
                kinds(i) = "F"c
            ElseIf t.Contains("DATE") Then
                kinds(i) = "D"c
            Else
                ' Any other declared type, BIT, DECIMAL and MONEY among them, comes back as
                ' NVARCHAR text, and SMALLINT or TINYINT as a four-byte INT, where SQL Server
                ' returns each with its own type.
                kinds(i) = "S"c
            End If
        Next

        w.Write(CByte(&H81))
        w.Write(CUShort(count))
        For i = 0 To count - 1
            w.Write(0UI)
            w.Write(CUShort(&H9))
            Select Case kinds(i)
                Case "I"c : w.Write(New Byte() {&H26, 4})
                Case "L"c : w.Write(New Byte() {&H26, 8})
                Case "F"c : w.Write(New Byte() {&H6D, 8})
                Case "D"c : w.Write(New Byte() {&H6F, 8})
                Case Else
                    w.Write(New Byte() {&HE7, &H40, &H1F})
                    w.Write(Collation)
            End Select
            WriteBVarChar(w, reader.GetName(i))
        Next

        For Each values In rows
            w.Write(CByte(&HD1))
            For i = 0 To count - 1
                Dim v = values(i)
                If IsDBNull(v) Then
                    If kinds(i) = "S"c Then w.Write(&HFFFFUS) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case kinds(i)
                    Case "I"c
                        w.Write(CByte(4))
                        w.Write(Convert.ToInt32(v))
                    Case "L"c
                        w.Write(CByte(8))
                        w.Write(Convert.ToInt64(v))
                    Case "F"c
                        w.Write(CByte(8))
                        w.Write(Convert.ToDouble(v))
                    Case "D"c
                        ' Days since 1900-01-01, then three-hundredths of a second since midnight.
                        Dim d = If(TypeOf v Is String, DateTime.Parse(CStr(v)), Convert.ToDateTime(v))
                        w.Write(CByte(8))
                        w.Write(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays))
                        w.Write(CUInt(Math.Min(d.TimeOfDay.Ticks * 3 \ 100000, 300L * 86400 - 1)))
                    Case Else
                        Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))
                        w.Write(CUShort(bytes.Length))
                        w.Write(bytes)
                End Select
            Next
        Next
        WriteDone(w, DONE_COUNT Or DONE_MORE, &HC1US, rows.Count)
    End Sub

    ''' <summary>Begin, commit and rollback as SQLite statements, each acknowledged with its ENVCHANGE.</summary>
    Private Function RunTransaction(message As Byte()) As Byte()
        Dim request = BitConverter.ToUInt16(message, BitConverter.ToInt32(message, 0))
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        Try
            Select Case request
                Case 5
                    ' BEGIN IMMEDIATE takes SQLite's write lock on the whole file at once, so
                    ' while one connection holds a transaction, another connection's writes wait
                    ' or fail; SQL Server locks rows, pages or tables as each statement needs
                    ' them.
                    TdsServer.Exec(_db, "BEGIN IMMEDIATE")
                    _transaction += 1
                    WriteTransactionChange(w, 8, _transaction, 0)
                Case 7
                    TdsServer.Exec(_db, "COMMIT")
                    WriteTransactionChange(w, 9, 0, _transaction)
                Case 8
                    TdsServer.Exec(_db, "ROLLBACK")
                    WriteTransactionChange(w, &HA, 0, _transaction)
                Case Else
                    Return ErrorReply("transaction request " & request & " is not supported by the stand-in")
            End Select
        Catch ex As SqliteException
            Return ErrorReply(ex.Message)
        End Try
        WriteDone(w, 0, 0, 0)
        Return ms.ToArray()
    End Function

    ''' <summary>ENVCHANGE 8 (begin), 9 (commit) or 10 (rollback); a descriptor of 0 stands for none.</summary>
    Private Shared Sub WriteTransactionChange(w As BinaryWriter, type As Byte, newValue As Long, oldValue As Long)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + If(newValue <> 0, 8, 0) + If(oldValue <> 0, 8, 0)))
        w.Write(type)
        For Each value In {newValue, oldValue}
            If value = 0 Then
                w.Write(CByte(0))
            Else
                w.Write(CByte(8))
                w.Write(value)
            End If
        Next
    End Sub

    ''' <summary>An ERROR token (class 16, so the client raises SqlException) and a DONE with the error bit.</summary>
    Private Shared Function ErrorReply(message As String) As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        Dim server = "SqlServerStandIn"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        ' Every failure is reported with error number 50000 and class 16, carrying the SQLite
        ' message text; SQL Server sends the number and class of the actual error.
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(w, server)
        WriteBVarChar(w, "")
        w.Write(1)
        WriteDone(w, DONE_ERROR, 0, 0)
        Return ms.ToArray()
    End Function

    Private Shared Sub WriteDone(w As BinaryWriter, status As UShort, command As UShort, rowCount As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(command)
        w.Write(rowCount)
    End Sub

    Private Shared Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

End Class
