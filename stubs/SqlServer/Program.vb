' SqlServer: a STAND-IN FOR MICROSOFT SQL SERVER, for development and tests only.
'
' SQL Server can't run on this machine, so this program listens on 127.0.0.1:1433, speaks the part of
' TDS 7.4 that Mono's System.Data.SqlClient uses (clear text, no encryption), and hands all the work
' to PostgreSQL (127.0.0.1:5432, the database and login that the client names). One thread per client
' connection; each TDS connection holds its own NpgsqlConnection.
'
'   SQL batch   the text runs on PostgreSQL as given (PostgreSQL's dialect); each result set comes back
'               as COLMETADATA/ROW/DONE, the last DONE carries the rows changed. The one exception:
'               BACKUP DATABASE <db> TO DISK = '<file>' writes <file> with pg_dump (backslashes in
'               the path are folder separators).
'   RPC         sp_executesql runs its text with the @names bound as parameters, each value converted
'               to the type PostgreSQL gives that parameter in the text. Any other name calls
'               the routine of that name in schema public (names of routines and parameters match
'               without case and trailing spaces, @ dropped; values are converted to the declared
'               types as SQL Server converts implicitly). A PROCEDURE runs with CALL and its INOUT
'               values come back in the client's output parameters; a FUNCTION's rows come back as a
'               result set.
'   Transactions from the transaction manager requests run as BEGIN/COMMIT/ROLLBACK; a connection
'               reset rolls back what is open. While a transaction is open, each request (a batch, or
'               one call of an RPC) runs under a savepoint of its own, released when it succeeds and
'               rolled back to when it fails: as on SQL Server, an error undoes the failing request
'               alone and the transaction goes on (PostgreSQL would abort all of it). A PostgreSQL
'               error comes back as an ERROR token (number 50000, class 16) with PostgreSQL's message.
'
' Row-count convention: a procedure may declare an INOUT parameter named rows_affected (integer,
' default 0) that the client never passes. The procedure sets it to the number of rows it changed;
' the stand-in sends that number as the row count of the procedure's DONEPROC (DONE_COUNT) instead of
' as an output value, so ExecuteNonQuery() on the procedure returns it. A procedure without it reports
' no count (ExecuteNonQuery gives -1).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Module Program
    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}, working on PostgreSQL 127.0.0.1:5432", port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session(client).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module

''' <summary>One client connection.</summary>
Public Class Session
    Private ReadOnly _client As TcpClient
    Private ReadOnly _w As TdsWriter
    Private _pg As NpgsqlConnection
    Private _login As NpgsqlConnectionStringBuilder
    Private _inTransaction As Boolean
    Private _transactionId As Long

    Public Sub New(client As TcpClient)
        _client = client
        _client.NoDelay = True
        _w = New TdsWriter(client.GetStream())
    End Sub

    Public Sub Run()
        Try
            Do
                Dim msg = TdsMessage.Read(_client.GetStream())
                If msg Is Nothing Then Exit Do
                If (msg.Status And &H8) <> 0 AndAlso _inTransaction Then RollbackOpen()
                Select Case msg.PacketType
                    Case &H12 : Prelogin()
                    Case &H10 : Login(msg.Data)
                    Case &H1 : Batch(msg.Data)
                    Case &H3 : Rpc(msg.Data)
                    Case &HE : TransactionRequest(msg.Data)
                    Case &H6 : Tokens.Done(_w, TOKEN_DONE, DONE_ATTN, 0, 0)
                    Case Else
                        Tokens.Error(_w, 50000, 1, 16, String.Format("The stand-in does not handle TDS messages of type 0x{0:X2}.", msg.PacketType))
                        Tokens.Done(_w, TOKEN_DONE, DONE_ERROR, 0, 0)
                End Select
                _w.EndMessage()
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' the client went away
        Catch ex As Exception
            Console.Error.WriteLine("session ended: " & ex.ToString())
        Finally
            If _pg IsNot Nothing Then _pg.Dispose()
            _client.Close()
        End Try
    End Sub

    ' ---- login ----

    Private Sub Prelogin()
        ' Options: VERSION, ENCRYPTION, INSTOPT, THREADID, MARS, then their data.
        Dim data As Byte()() = {
            New Byte() {15, 0, 7, &HD0, 0, 0},   ' 15.0.2000
            New Byte() {2},                      ' ENCRYPT_NOT_SUP
            New Byte() {0},                      ' default instance
            BitConverter.GetBytes(Environment.CurrentManagedThreadId),
            New Byte() {0}}                      ' no MARS
        Dim offset = data.Length * 5 + 1
        For i = 0 To data.Length - 1
            _w.U8(i) : _w.U8(offset >> 8) : _w.U8(offset And &HFF) : _w.U8(0) : _w.U8(data(i).Length)
            offset += data(i).Length
        Next
        _w.U8(&HFF)
        For Each d In data
            _w.Bytes(d)
        Next
    End Sub

    Private Shared Function LoginString(data As Byte(), at As Integer, Optional password As Boolean = False) As String
        Dim offset = BitConverter.ToUInt16(data, at)
        Dim chars = BitConverter.ToUInt16(data, at + 2)
        Dim b(chars * 2 - 1) As Byte
        Array.Copy(data, offset, b, 0, b.Length)
        If password Then
            For i = 0 To b.Length - 1
                Dim x As Integer = b(i) Xor &HA5
                b(i) = CByte(((x << 4) And &HF0) Or (x >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(b)
    End Function

    Private Sub Login(data As Byte())
        Dim packetSize = Math.Min(32767, Math.Max(512, BitConverter.ToInt32(data, 8)))
        _login = New NpgsqlConnectionStringBuilder With {
            .Host = "127.0.0.1", .Port = 5432,
            .Username = LoginString(data, 40), .Password = LoginString(data, 44, True), .Database = LoginString(data, 68),
            .Pooling = False, .CommandTimeout = 0}
        If _login.Database = "" Then _login.Database = _login.Username
        Try
            _pg = New NpgsqlConnection(_login.ConnectionString)
            _pg.Open()
        Catch ex As Exception
            _pg = Nothing
            Dim reason = If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message)
            Tokens.Error(_w, 18456, 1, 14, String.Format("Login failed for user '{0}'. {1}", _login.Username, reason))
            Tokens.Done(_w, TOKEN_DONE, DONE_ERROR, 0, 0)
            Return
        End Try
        Tokens.EnvChange(_w, 1, _login.Database, "master")
        Tokens.EnvChangeBytes(_w, 7, TypeInfo.DefaultCollation, {})
        Tokens.LoginAck(_w)
        Tokens.EnvChange(_w, 4, packetSize.ToString(), "4096")
        Tokens.Done(_w, TOKEN_DONE, DONE_FINAL, 0, 0)
        _w.PacketSize = packetSize
    End Sub

    ' ---- requests ----

    Private Shared Function Reader(data As Byte()) As BinaryReader
        Dim br As New BinaryReader(New MemoryStream(data), Encoding.Unicode)
        ' ALL_HEADERS (TDS 7.2+): its total length includes itself
        If data.Length >= 4 Then
            Dim total = br.ReadInt32()
            If total >= 4 AndAlso total <= data.Length Then br.BaseStream.Position = total Else br.BaseStream.Position = 0
        End If
        Return br
    End Function

    Private Shared Function ReadChars(br As BinaryReader, count As Integer) As String
        Return Encoding.Unicode.GetString(br.ReadBytes(count * 2))
    End Function

    ''' <summary>Reports an error: ERROR then a DONE-kind token with DONE_ERROR.</summary>
    Private Sub SendError(ex As Exception, doneToken As Byte, more As Boolean, Optional procName As String = "")
        Dim number = 50000, message = ex.Message
        If TypeOf ex Is PostgresException Then
            message = CType(ex, PostgresException).MessageText
        ElseIf TypeOf ex Is SqlServerError Then
            number = CType(ex, SqlServerError).Number
        ElseIf TypeOf ex Is NpgsqlException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse
               TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException Then
            ' reported as it is
        Else
            Console.Error.WriteLine(ex.ToString())
        End If
        Tokens.Error(_w, number, 1, 16, message, procName)
        Tokens.Done(_w, doneToken, DONE_ERROR Or If(more, DONE_MORE, 0), 0, 0)
    End Sub

    Private Function Command(sql As String) As NpgsqlCommand
        Return New NpgsqlCommand(sql, _pg)
    End Function

    Private Sub RequireLogin()
        If _pg Is Nothing Then Throw New SqlServerError("The connection has not logged in.")
    End Sub

    Private Sub Batch(data As Byte())
        Dim br = Reader(data)
        Dim sql = ReadChars(br, CInt((br.BaseStream.Length - br.BaseStream.Position) \ 2))
        Try
            RequireLogin()
            Dim file = Pg.BackupFile(sql)
            If file IsNot Nothing Then
                Pg.Backup(_login, file)
                Tokens.Done(_w, TOKEN_DONE, DONE_FINAL, 0, 0)
                Return
            End If
            Guarded(Sub()
                        Using cmd = Command(sql)
                            Dim changed = Pg.SendResults(_w, cmd, False)
                            Tokens.Done(_w, TOKEN_DONE, If(changed >= 0, DONE_COUNT, 0), If(changed >= 0, &HC5, 0), Math.Max(changed, 0))
                        End Using
                    End Sub)
        Catch ex As Exception
            SendError(ex, TOKEN_DONE, False)
        End Try
    End Sub

    ' ---- RPC ----

    Private Class RpcParam
        Public Name As String
        Public IsOutput As Boolean
        Public Type As TypeInfo
        Public Value As Object
        Public ReadOnly Property Key As String
            Get
                Return Session.Key(Name)
            End Get
        End Property
    End Class

    Private Class RpcCall
        Public Name As String = ""
        Public ProcId As Integer
        Public Params As New List(Of RpcParam)
    End Class

    ''' <summary>A name as matched: without @, trailing spaces or case.</summary>
    Private Shared Function Key(name As String) As String
        Return If(name, "").TrimStart("@"c).TrimEnd().ToLowerInvariant()
    End Function

    Private Sub Rpc(data As Byte())
        Dim br = Reader(data)
        Dim calls As New List(Of RpcCall)
        Dim s = br.BaseStream
        Do
            Dim c As New RpcCall
            Dim n = br.ReadUInt16()
            If n = &HFFFF Then c.ProcId = br.ReadUInt16() Else c.Name = ReadChars(br, n)
            br.ReadUInt16()   ' option flags
            While s.Position < s.Length
                Dim b = data(CInt(s.Position))
                If b = &HFF OrElse b = &HFE Then s.Position += 1 : Exit While   ' next RPC of the batch
                Dim p As New RpcParam With {.Name = ReadChars(br, br.ReadByte())}
                p.IsOutput = (br.ReadByte() And 1) <> 0
                p.Type = TypeInfo.Read(br)
                p.Value = p.Type.ReadValue(br)
                c.Params.Add(p)
            End While
            calls.Add(c)
        Loop While s.Position < s.Length
        For i = 0 To calls.Count - 1
            Dim more = i < calls.Count - 1
            Dim c = calls(i)
            Try
                RequireLogin()
                If c.ProcId = 10 OrElse Key(c.Name) = "sp_executesql" Then
                    Guarded(Sub() ExecuteSql(c, more))
                ElseIf c.ProcId <> 0 Then
                    Throw New SqlServerError(String.Format("The stand-in does not handle system procedure {0}.", c.ProcId))
                Else
                    Guarded(Sub() CallRoutine(c, more))
                End If
            Catch ex As Exception
                SendError(ex, TOKEN_DONEPROC, more, c.Name)
            End Try
        Next
    End Sub

    ''' <summary>sp_executesql: statement, declarations, then the values, bound by name, each converted as SQL
    ''' Server converts implicitly to the type that PostgreSQL gives its parameter in the statement.</summary>
    Private Sub ExecuteSql(c As RpcCall, more As Boolean)
        If c.Params.Count = 0 Then Throw New SqlServerError("Procedure expects parameter '@statement', which was not supplied.", 201)
        Using cmd = Command(Conv.ToText(c.Params(0).Value))
            Dim types As New Dictionary(Of String, String)
            If c.Params.Count > 2 Then
                NpgsqlCommandBuilder.DeriveParameters(cmd)
                For Each d As NpgsqlParameter In cmd.Parameters
                    types(Key(d.ParameterName)) = d.DataTypeName
                Next
                cmd.Parameters.Clear()
            End If
            For Each p In c.Params.Skip(2)
                Dim np = Pg.ToParameter(p.Value, If(types.ContainsKey(p.Key), types(p.Key), "text"))
                np.ParameterName = p.Name.TrimStart("@"c)
                cmd.Parameters.Add(np)
            Next
            Dim changed = Pg.SendResults(_w, cmd, True)
            Tokens.ReturnStatus(_w, 0)
            Tokens.Done(_w, TOKEN_DONEPROC, If(more, DONE_MORE, 0) Or If(changed >= 0, DONE_COUNT, 0), CMD_EXECUTE, Math.Max(changed, 0))
        End Using
    End Sub

    Private Shared Function Quote(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    ''' <summary>Calls the PostgreSQL routine of the RPC's name.</summary>
    Private Sub CallRoutine(c As RpcCall, more As Boolean)
        ' [dbo].[Name];1 -> Name
        Dim name = c.Name.Trim()
        If name.Contains(";"c) Then name = name.Substring(0, name.IndexOf(";"c))
        name = name.Split("."c).Last().Trim("["c, "]"c, """"c)
        Dim r = Routine.Find(_pg, name)
        If r Is Nothing Then Throw New SqlServerError(String.Format("Could not find stored procedure '{0}'.", c.Name), 2812)

        ' what the client may name: the inputs, and a procedure's OUT parameters too (for their values)
        Dim inputs = r.Args.Where(Function(a) a.IsInput OrElse (a.Mode = "o" AndAlso r.Kind = "p")).ToList()
        Dim given As New Dictionary(Of RoutineArg, RpcParam)
        For i = 0 To c.Params.Count - 1
            Dim p = c.Params(i)
            Dim arg As RoutineArg
            If p.Key = "" Then
                If i >= inputs.Count Then Throw New SqlServerError(String.Format("Procedure or function {0} has too many arguments specified.", name), 8144)
                arg = inputs(i)
            Else
                arg = inputs.FirstOrDefault(Function(a) Key(a.Name) = p.Key)
                If arg Is Nothing Then
                    If c.Params.Count > inputs.Count Then Throw New SqlServerError(String.Format("Procedure or function {0} has too many arguments specified.", name), 8144)
                    Throw New SqlServerError(String.Format("{0} is not a parameter for procedure {1}.", p.Name, name), 8145)
                End If
            End If
            given(arg) = p
        Next
        Dim missing = inputs.FirstOrDefault(Function(a) a.IsInput AndAlso Not a.HasDefault AndAlso Not given.ContainsKey(a))
        If missing IsNot Nothing Then
            Throw New SqlServerError(String.Format("Procedure or function '{0}' expects parameter '@{1}', which was not supplied.", name, missing.Name), 201)
        End If

        Dim parts As New List(Of String)
        Using cmd = Command("")
            For Each a In r.Args
                If a.Mode = "o" AndAlso r.Kind = "p" Then
                    parts.Add(Quote(a.Name) & " => NULL")   ' CALL wants a placeholder for OUT parameters
                ElseIf given.ContainsKey(a) Then
                    cmd.Parameters.Add(Pg.ToParameter(given(a).Value, a.Type))
                    parts.Add(Quote(a.Name) & " => $" & cmd.Parameters.Count)
                End If
            Next
            Dim args = String.Join(", ", parts)
            If r.Kind = "p" Then
                cmd.CommandText = "CALL " & Quote(r.Name) & "(" & args & ")"
                Dim outputs As New Dictionary(Of String, Object)
                Using rd = cmd.ExecuteReader()
                    If rd.FieldCount > 0 AndAlso rd.Read() Then
                        For i = 0 To rd.FieldCount - 1
                            outputs(Key(rd.GetName(i))) = rd.GetValue(i)
                        Next
                    End If
                End Using
                Dim rowsArg = r.Args.FirstOrDefault(Function(a) a.Mode = "b" AndAlso Key(a.Name) = "rows_affected" AndAlso Not given.ContainsKey(a))
                Tokens.ReturnStatus(_w, 0)
                For i = 0 To c.Params.Count - 1
                    Dim p = c.Params(i)
                    If Not p.IsOutput Then Continue For
                    Dim value = p.Value
                    Dim arg = given.FirstOrDefault(Function(kv) kv.Value Is p).Key
                    If arg IsNot Nothing AndAlso outputs.ContainsKey(Key(arg.Name)) Then value = outputs(Key(arg.Name))
                    Tokens.ReturnValue(_w, i + 1, p.Name, p.Type.AsNullable(), value)
                Next
                Dim status = If(more, DONE_MORE, 0)
                Dim count As Long = 0
                If rowsArg IsNot Nothing AndAlso outputs.ContainsKey(Key(rowsArg.Name)) AndAlso Not TypeOf outputs(Key(rowsArg.Name)) Is DBNull Then
                    status = status Or DONE_COUNT
                    count = Conv.ToLong(outputs(Key(rowsArg.Name)))
                End If
                Tokens.Done(_w, TOKEN_DONEPROC, status, CMD_EXECUTE, count)
            Else
                If r.ReturnType = "void" Then
                    cmd.CommandText = "SELECT " & Quote(r.Name) & "(" & args & ")"
                    cmd.ExecuteNonQuery()
                Else
                    cmd.CommandText = "SELECT * FROM " & Quote(r.Name) & "(" & args & ")"
                    Pg.SendResults(_w, cmd, True)
                End If
                Tokens.ReturnStatus(_w, 0)
                Tokens.Done(_w, TOKEN_DONEPROC, If(more, DONE_MORE, 0), CMD_EXECUTE, 0)
            End If
        End Using
    End Sub

    ' ---- transactions ----

    Private Sub Execute(sql As String)
        Using cmd = Command(sql)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs one request; inside a transaction, under a savepoint that its error rolls back to.</summary>
    Private Sub Guarded(work As Action)
        If Not _inTransaction Then work() : Return
        Execute("SAVEPOINT request")
        Try
            work()
        Catch
            Execute("ROLLBACK TO SAVEPOINT request")
            Throw
        Finally
            Execute("RELEASE SAVEPOINT request")
        End Try
    End Sub

    Private Function Descriptor() As Byte()
        Return BitConverter.GetBytes(_transactionId)
    End Function

    Private Sub RollbackOpen()
        Try
            Execute("ROLLBACK")
        Catch ex As Exception
            Console.Error.WriteLine("rollback on reset: " & ex.Message)
        End Try
        _inTransaction = False
    End Sub

    Private Sub Begin(isolation As Integer)
        Dim levels = {"", " ISOLATION LEVEL READ UNCOMMITTED", " ISOLATION LEVEL READ COMMITTED", " ISOLATION LEVEL REPEATABLE READ", " ISOLATION LEVEL SERIALIZABLE", " ISOLATION LEVEL REPEATABLE READ"}
        Execute("BEGIN" & If(isolation > 0 AndAlso isolation < levels.Length, levels(isolation), ""))
        _inTransaction = True
        _transactionId += 1
        Tokens.EnvChangeBytes(_w, 8, Descriptor(), {})
    End Sub

    Private Sub TransactionRequest(data As Byte())
        Dim br = Reader(data)
        Try
            RequireLogin()
            Dim request = br.ReadUInt16()
            Select Case request
                Case 5   ' TM_BEGIN_XACT
                    Begin(br.ReadByte())
                Case 7, 8   ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                    Dim name = ReadChars(br, br.ReadByte())
                    If request = 8 AndAlso name <> "" Then
                        Execute("ROLLBACK TO SAVEPOINT " & Quote(name))
                    Else
                        Execute(If(request = 7, "COMMIT", "ROLLBACK"))
                        _inTransaction = False
                        Tokens.EnvChangeBytes(_w, If(request = 7, 9, 10), {}, Descriptor())
                    End If
                    If br.BaseStream.Position < br.BaseStream.Length AndAlso (br.ReadByte() And 1) <> 0 Then
                        Dim isolation = br.ReadByte()
                        Begin(isolation)
                    End If
                Case 9   ' TM_SAVE_XACT
                    Execute("SAVEPOINT " & Quote(ReadChars(br, br.ReadByte())))
                Case Else
                    Throw New SqlServerError(String.Format("The stand-in does not handle transaction manager request {0}.", request))
            End Select
            Tokens.Done(_w, TOKEN_DONE, DONE_FINAL, 0, 0)
        Catch ex As Exception
            SendError(ex, TOKEN_DONE, False)
        End Try
    End Sub
End Class
