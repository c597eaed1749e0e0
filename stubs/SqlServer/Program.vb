' Stand-in for SQL Server: listens on a loopback port, speaks the part of TDS 7.4 that Mono's
' SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL batches and sp_executesql calls) and
' hands each statement, rewritten by TSql, to a SQLite database file: the given one, or for a login
' that names another database (Initial Catalog) the file of that name, with .db, beside it.
' Usage: SqlServer <port> <database file> [T-SQL script to run at start]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Private DbFile As String
    Private ReadOnly DbLock As New Object
    ' Latin1_General_CI_AS
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(ByVal args As String())
        DbFile = args(1)
        If args.Length > 2 Then
            Using db As New SqliteConnection("Data Source=" & DbFile)
                db.Open()
                For Each batch As String In RegularExpressions.Regex.Split(File.ReadAllText(args(2)), "^\s*GO\s*$", RegularExpressions.RegexOptions.Multiline Or RegularExpressions.RegexOptions.IgnoreCase)
                    For Each statement As String In TSql.ToSQLite(batch)
                        Using cmd As New SqliteCommand(statement, db)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                Next
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Each connection gets its own thread, but DbLock in Execute lets only one batch run at a time
    ''' across all connections, unlike SQL Server, which runs sessions side by side.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)
        Using db As New SqliteConnection, stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim data As Byte() = ReadMessage(stream, type)
                    If data Is Nothing Then Exit Do
                    Select Case type
                        ' The PRELOGIN reply always refuses encryption, whatever the client asks,
                        ' so the session is never encrypted, whereas SQL Server can negotiate TLS
                        ' at this step.
                        Case &H12 : Send(stream, PreLoginReply())
                        Case &H10
                            ' LOGIN7 gives the database's offset and length in characters at 68.
                            Dim catalog As String = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), 2 * BitConverter.ToUInt16(data, 70))
                            ' Any user name and password are accepted unchecked, unlike SQL
                            ' Server, which fails a login it cannot verify; only the database name
                            ' is read, and SqliteConnection's default mode creates an empty file
                            ' for a name with no file, where SQL Server would fail the login for
                            ' an unknown database.
                            db.ConnectionString = "Data Source=" & If(catalog = "", DbFile, Path.Combine(Path.GetDirectoryName(DbFile), catalog & ".db"))
                            db.Open()
                            Send(stream, LoginReply())
                        Case &H1, &H3 : Send(stream, Execute(db, data, type = &H3))
                        ' Attention is answered with a DONE marked as attention, but nothing is
                        ' cancelled, since each batch here runs to its end before the next message
                        ' is read.
                        Case &H6 : Send(stream, Done(&HFD, &H20, 0, 0))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>Reads packets up to the one marked end of message; Nothing once the client has gone.</summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body As Byte() = ReadExactly(stream, (CInt(header(2)) << 8 Or header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends a tabular result (type 4) in packets of at most 4096 bytes.</summary>
    Private Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0, packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Function PreLoginReply() As Byte()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, MARS, then the terminator; data from offset 21.
        Return {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                11, 0, 0, 0, 0, 0, 2, 0, 0}
    End Function

    Private Function LoginReply() As Byte()
        Dim t As New Tokens
        ' ENVCHANGE: the collation.
        t.Byte1(&HE3) : t.Word(8) : t.Byte1(7) : t.Byte1(5) : t.Bytes(Collation) : t.Byte1(0)
        ' LOGINACK: T-SQL, TDS 7.4, the program's name and version.
        Dim name As String = "SQLite"
        t.Byte1(&HAD) : t.Word(10 + 2 * name.Length) : t.Byte1(1) : t.Bytes({&H74, 0, 0, 4}) : t.BVarChar(name) : t.Bytes({11, 0, 0, 0})
        t.Bytes(Done(&HFD, 0, 0, 0))
        Return t.ToArray()
    End Function

    Private Function Done(ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long) As Byte()
        Dim t As New Tokens
        t.Byte1(token) : t.Word(status) : t.Word(command) : t.Bytes(BitConverter.GetBytes(count))
        Return t.ToArray()
    End Function

    ''' <summary>
    ''' Runs a SQL batch, or an sp_executesql call with its parameters, statement by statement: each
    ''' gives its columns and rows, then DONE (DONEINPROC in a call) with its row count. A failing
    ''' statement gives an ERROR token and ends the batch.
    ''' </summary>
    Private Function Execute(ByVal db As SqliteConnection, ByVal data As Byte(), ByVal isCall As Boolean) As Byte()
        Dim t As New Tokens
        Dim r As New Reader(data, BitConverter.ToInt32(data, 0))
        Dim sql As String
        Dim parameters As New Dictionary(Of String, Object)
        Dim doneToken As Byte = CByte(If(isCall, &HFF, &HFD))
        Try
            ' Only sp_executesql is served; a call to any other stored procedure ends in an ERROR
            ' token, where SQL Server would run that procedure.
            If isCall Then
                ' Only sp_executesql (procedure id 10): its text, its declarations, then the values.
                If r.Word() <> &HFFFF OrElse r.Word() <> 10 Then Throw New NotSupportedException("Only sp_executesql is served")
                r.Word()
                sql = CStr(r.Parameter().Value)
                r.Parameter()
                While r.More
                    Dim p As KeyValuePair(Of String, Object) = r.Parameter()
                    parameters(p.Key) = p.Value
                End While
            Else
                sql = Encoding.Unicode.GetString(data, r.Position, data.Length - r.Position)
            End If
            SyncLock DbLock
                Dim statements As List(Of String) = TSql.ToSQLite(sql)
                For n As Integer = 0 To statements.Count - 1
                    Dim more As Integer = If(n < statements.Count - 1 OrElse isCall, 1, 0)
                    Using cmd As New SqliteCommand(statements(n), db)
                        For Each p As KeyValuePair(Of String, Object) In parameters
                            If statements(n).Contains(p.Key, StringComparison.OrdinalIgnoreCase) Then cmd.Parameters.AddWithValue(p.Key, p.Value)
                        Next
                        Using reader As SqliteDataReader = cmd.ExecuteReader()
                            If reader.FieldCount > 0 Then
                                Dim rows As New List(Of Object())
                                While reader.Read()
                                    Dim values(reader.FieldCount - 1) As Object
                                    reader.GetValues(values)
                                    rows.Add(values)
                                End While
                                t.Result(reader, rows)
                                t.Bytes(Done(doneToken, more Or &H10, &HC1, rows.Count))
                            Else
                                Dim command As Integer = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, statements(n).TrimStart().Split(" "c)(0).ToUpperInvariant())
                                t.Bytes(Done(doneToken, more Or If(command >= 0, &H10, 0), If(command >= 0, &HC3 + command, 0), Math.Max(reader.RecordsAffected, 0)))
                            End If
                        End Using
                    End Using
                Next
            End SyncLock
            If isCall Then t.Byte1(&H79) : t.Bytes(BitConverter.GetBytes(0)) : t.Bytes(Done(&HFE, 0, 0, 0))
            If Not isCall AndAlso t.Length = 0 Then t.Bytes(Done(&HFD, 0, 0, 0))
        Catch ex As Exception
            Dim message As String = Left(ex.Message, 4000)
            ' Every failure goes out as error number 50000 with state 1, severity 16 and the
            ' SQLite message, not with the error number SQL Server would give for that fault.
            t.Byte1(&HAA) : t.Word(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * 6 + 1 + 4)
            t.Bytes(BitConverter.GetBytes(50000)) : t.Byte1(1) : t.Byte1(16)
            t.Word(message.Length) : t.Bytes(Encoding.Unicode.GetBytes(message))
            t.BVarChar("SQLite") : t.BVarChar("") : t.Bytes(BitConverter.GetBytes(1))
            t.Bytes(Done(If(isCall, &HFE, &HFD), 2, 0, 0))
        End Try
        Return t.ToArray()
    End Function

    ''' <summary>Writes TDS tokens; values go as NULL, BIGINT, FLOAT or NVARCHAR.</summary>
    Private Class Tokens
        Inherits MemoryStream

        Sub Byte1(ByVal b As Integer)
            WriteByte(CByte(b))
        End Sub
        Sub Word(ByVal v As Integer)
            Bytes(BitConverter.GetBytes(CUShort(v)))
        End Sub
        Sub Bytes(ByVal b As Byte())
            Write(b, 0, b.Length)
        End Sub
        Sub BVarChar(ByVal s As String)
            Byte1(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
        End Sub

        ''' <summary>COLMETADATA, then a ROW a row. A column's type comes from its values: whole numbers, decimals, else text (MAX past 4000 characters).</summary>
        Sub Result(ByVal reader As SqliteDataReader, ByVal rows As List(Of Object()))
            Dim types(reader.FieldCount - 1) As Byte
            Byte1(&H81) : Word(reader.FieldCount)
            For c As Integer = 0 To reader.FieldCount - 1
                Dim column As Integer = c
                Dim values = rows.Select(Function(row) row(column)).Where(Function(v) Not IsDBNull(v)).ToList()
                Dim longest As Integer = values.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture).Length).DefaultIfEmpty(0).Max()
                ' Column types come from the values returned, not from the declared columns as in
                ' SQL Server: a column with no rows or only nulls goes as NVARCHAR(4000), whole
                ' numbers always go as BIGINT and decimals as FLOAT whatever the declared type,
                ' and dates go as text.
                If values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long) Then
                    types(c) = &H26
                ElseIf values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                    types(c) = &H6D
                Else
                    types(c) = CByte(If(longest > 4000, 1, 0))
                End If
                Bytes(BitConverter.GetBytes(0)) : Word(1)
                Select Case types(c)
                    Case &H26, &H6D : Byte1(types(c)) : Byte1(8)
                    Case Else : Byte1(&HE7) : Word(If(types(c) = 1, &HFFFF, 8000)) : Bytes(Collation)
                End Select
                BVarChar(Left(reader.GetName(c), 128))
            Next
            For Each row As Object() In rows
                Byte1(&HD1)
                For c As Integer = 0 To row.Length - 1
                    Dim v As Object = row(c)
                    If types(c) = &H26 OrElse types(c) = &H6D Then
                        If IsDBNull(v) Then
                            Byte1(0)
                        Else
                            Byte1(8)
                            Bytes(If(types(c) = &H26, BitConverter.GetBytes(CLng(v)), BitConverter.GetBytes(Convert.ToDouble(v))))
                        End If
                    ElseIf IsDBNull(v) Then
                        If types(c) = 1 Then Bytes(BitConverter.GetBytes(ULong.MaxValue)) Else Word(&HFFFF)
                    Else
                        Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                        If types(c) = 1 Then
                            ' PLP: the whole length, one chunk, then the terminator.
                            Bytes(BitConverter.GetBytes(CLng(text.Length))) : Bytes(BitConverter.GetBytes(text.Length)) : Bytes(text) : Bytes(BitConverter.GetBytes(0))
                        Else
                            Word(text.Length) : Bytes(text)
                        End If
                    End If
                Next
            Next
        End Sub
    End Class

    ''' <summary>Reads the parameters of an RPC request: NULL, integers and NVARCHAR (MAX too).</summary>
    Private Class Reader
        Private ReadOnly Data As Byte()
        Public Position As Integer

        Sub New(ByVal data As Byte(), ByVal position As Integer)
            Me.Data = data
            Me.Position = position
        End Sub

        ReadOnly Property More As Boolean
            Get
                Return Position < Data.Length
            End Get
        End Property

        Function Byte1() As Integer
            Position += 1
            Return Data(Position - 1)
        End Function
        Function Word() As Integer
            Position += 2
            Return BitConverter.ToUInt16(Data, Position - 2)
        End Function
        Function Text(ByVal bytes As Integer) As String
            Position += bytes
            Return Encoding.Unicode.GetString(Data, Position - bytes, bytes)
        End Function

        Function Parameter() As KeyValuePair(Of String, Object)
            Dim name As String = Text(2 * Byte1())
            Byte1()
            Dim type As Integer = Byte1()
            Dim value As Object = DBNull.Value
            Select Case type
                Case &H26
                    Dim size As Integer = Byte1()
                    Dim length As Integer = Byte1()
                    If length > 0 Then value = If(length = 8, BitConverter.ToInt64(Data, Position), If(length = 4, BitConverter.ToInt32(Data, Position), If(length = 2, BitConverter.ToInt16(Data, Position), CLng(Data(Position)))))
                    Position += length
                Case &HE7
                    Dim size As Integer = Word()
                    Position += 5
                    If size = &HFFFF Then
                        Dim total As Long = BitConverter.ToInt64(Data, Position)
                        Position += 8
                        If total <> -1 Then
                            Dim s As New StringBuilder
                            Dim chunk As Integer = BitConverter.ToInt32(Data, Position)
                            Position += 4
                            While chunk > 0
                                s.Append(Text(chunk))
                                chunk = BitConverter.ToInt32(Data, Position)
                                Position += 4
                            End While
                            value = s.ToString()
                        End If
                    Else
                        Dim length As Integer = Word()
                        If length <> &HFFFF Then value = Text(length)
                    End If
                Case Else
                    Throw New NotSupportedException("Parameter type " & type & " is not served")
            End Select
            Return New KeyValuePair(Of String, Object)(name, value)
        End Function
    End Class
End Module
