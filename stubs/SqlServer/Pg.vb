' The PostgreSQL side of the SQL Server stand-in: finding routines, converting parameter values as
' SQL Server converts them implicitly, sending result sets, and BACKUP through pg_dump.
' See Program.vb for what the stand-in is.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

''' <summary>SQL Server's implicit conversions, between .NET values.</summary>
Public Module Conv
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Public ReadOnly Base1900 As New DateTime(1900, 1, 1)
    Private ReadOnly DateFormats As String() = {
        "M/d/yyyy", "M/d/yyyy H:mm", "M/d/yyyy h:mm tt", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "M/d/yyyy H:mm:ss.FFFFFFF",
        "M-d-yyyy", "M.d.yyyy", "yyyy-M-d", "yyyy-M-d H:mm", "yyyy-M-d H:mm:ss", "yyyy-M-d H:mm:ss.FFFFFFF",
        "yyyy-M-dTH:mm:ss", "yyyy-M-dTH:mm:ss.FFFFFFF", "yyyy-M-dTH:mm:ss.FFFFFFFK", "yyyy/M/d", "yyyyMMdd", "yyyyMMdd H:mm:ss",
        "d-MMM-yyyy", "d-MMM-yyyy H:mm:ss", "d-MMM-yyyy h:mm:ss tt", "d MMM yyyy", "MMM d yyyy", "MMM d yyyy h:mmtt"}

    Private Function Fail(v As Object, target As String) As Exception
        Return New SqlServerError(String.Format("Conversion failed when converting the nvarchar value '{0}' to data type {1}.", v, target), 245)
    End Function

    Public Function ToLong(v As Object) As Long
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s = "" Then Return 0
            Dim r As Long
            If Long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, r) Then Return r
            Throw Fail(v, "int")
        End If
        If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
        If TypeOf v Is Double OrElse TypeOf v Is Single Then Return CLng(Math.Truncate(CDbl(v)))
        If TypeOf v Is Decimal Then Return CLng(Decimal.Truncate(CDec(v)))
        ' Floor drops the time of day, so 2024-01-01 18:00 gives the day count of 2024-01-01. SQL
        ' Server instead rounds a datetime to the nearest day when converting to int, so from noon
        ' on it gives the next day's number.
        If TypeOf v Is DateTime Then Return CLng(Math.Floor((CDate(v) - Base1900).TotalDays))
        Return Convert.ToInt64(v, Inv)
    End Function

    Public Function ToDecimal(v As Object) As Decimal
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            ' Empty or blank text gives 0 here, unlike SQL Server, which raises error 8114 when it
            ' converts an empty string to numeric or decimal.
            If s = "" Then Return 0
            Dim r As Decimal
            If Decimal.TryParse(s, NumberStyles.Float, Inv, r) Then Return r
            Throw New SqlServerError("Error converting data type nvarchar to numeric.", 8114)
        End If
        If TypeOf v Is Boolean Then Return If(CBool(v), 1D, 0D)
        Return Convert.ToDecimal(v, Inv)
    End Function

    Public Function ToDouble(v As Object) As Double
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s = "" Then Return 0
            Dim r As Double
            If Double.TryParse(s, NumberStyles.Float, Inv, r) Then Return r
            Throw New SqlServerError("Error converting data type nvarchar to float.", 8114)
        End If
        If TypeOf v Is Boolean Then Return If(CBool(v), 1.0, 0.0)
        Return Convert.ToDouble(v, Inv)
    End Function

    Public Function ToBool(v As Object) As Boolean
        If TypeOf v Is Boolean Then Return CBool(v)
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim()
            If s = "" Then Return False
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim d As Double
            If Double.TryParse(s, NumberStyles.Float, Inv, d) Then Return d <> 0
            Throw Fail(v, "bit")
        End If
        Return ToDouble(v) <> 0
    End Function

    Public Function ToDateTime(v As Object) As DateTime
        If TypeOf v Is DateTime Then
            Dim d = CDate(v)
            Return If(d.Kind = DateTimeKind.Utc, d.ToLocalTime(), d)
        End If
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).DateTime   ' SQL Server keeps the clock time
        If TypeOf v Is DateOnly Then Return CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
        If TypeOf v Is String Then
            Dim s = Regex.Replace(CStr(v).Trim(), "\s+", " ")
            If s = "" Then Return Base1900
            Dim r As DateTime
            If DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, r) Then Return r
            If DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, r) Then Return r
            Throw New SqlServerError("Conversion failed when converting date and/or time from character string.", 241)
        End If
        If TypeOf v Is Boolean OrElse TypeOf v Is Byte() Then Throw New SqlServerError("Implicit conversion to datetime is not allowed.", 257)
        Return Base1900.AddDays(ToDouble(v))
    End Function

    ''' <summary>Text as SQL Server gives it: numbers invariant, bit as 1/0, datetime as 'Jan  1 2024 12:00AM'.</summary>
    Public Function ToText(v As Object) As String
        If TypeOf v Is String Then Return CStr(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is DateTime OrElse TypeOf v Is DateTimeOffset Then
            Dim d = ToDateTime(v)
            Dim h = d.Hour Mod 12
            Return String.Format(Inv, "{0} {1,2} {2} {3,2}:{4:00}{5}", d.ToString("MMM", Inv), d.Day, d.Year, If(h = 0, 12, h), d.Minute, If(d.Hour < 12, "AM", "PM"))
        End If
        If TypeOf v Is TimeOnly Then Return CType(v, TimeOnly).ToString("HH:mm:ss.FFFFFFF", Inv)
        If TypeOf v Is DateOnly Then Return CType(v, DateOnly).ToString("yyyy-MM-dd", Inv)
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        If TypeOf v Is Byte() Then Return Encoding.Unicode.GetString(CType(v, Byte()))
        If TypeOf v Is Array Then
            Dim parts As New List(Of String)
            For Each e In CType(v, Array)
                parts.Add(If(e Is Nothing OrElse TypeOf e Is DBNull, "NULL", ToText(e)))
            Next
            Return "{" & String.Join(",", parts) & "}"
        End If
        If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, Inv)
        Return v.ToString()
    End Function
End Module

''' <summary>An argument of a PostgreSQL routine.</summary>
Public Class RoutineArg
    Public Name As String
    Public Mode As String        ' i, o, b (INOUT), v (VARIADIC), t (TABLE column)
    Public Type As String        ' format_type, e.g. integer, numeric, character varying
    Public HasDefault As Boolean
    Public ReadOnly Property IsInput As Boolean
        Get
            Return Mode = "i" OrElse Mode = "b" OrElse Mode = "v"
        End Get
    End Property
End Class

''' <summary>A routine in schema public, as pg_proc describes it.</summary>
Public Class Routine
    Public Name As String
    Public Kind As String        ' p procedure, f function
    Public ReturnType As String
    Public Args As New List(Of RoutineArg)

    Public Shared Function Find(conn As NpgsqlConnection, name As String) As Routine
        Const sql = "select p.oid, p.proname, p.prokind::text, format_type(p.prorettype, null), p.pronargdefaults, " &
            "a.name, coalesce(a.mode, 'i'), format_type(a.typ, null) " &
            "from pg_proc p join pg_namespace n on n.oid = p.pronamespace " &
            "left join lateral unnest(coalesce(p.proallargtypes, p.proargtypes::oid[]), p.proargmodes::text[], p.proargnames) " &
            "with ordinality as a(typ, mode, name, ord) on a.typ is not null " &
            "where n.nspname = 'public' and lower(rtrim(p.proname)) = lower(rtrim(@name)) and p.prokind in ('p', 'f') " &
            "order by p.oid, a.ord"
        Dim r As Routine = Nothing
        Dim oid As UInteger, defaults As Integer
        Using cmd As New NpgsqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("name", name)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    If r Is Nothing Then
                        oid = CUInt(rd.GetValue(0))
                        r = New Routine With {.Name = rd.GetString(1), .Kind = rd.GetString(2), .ReturnType = rd.GetString(3)}
                        defaults = rd.GetInt16(4)
                    ElseIf CUInt(rd.GetValue(0)) <> oid Then
                        Exit While   ' an overload: the oldest routine of the name is used
                    End If
                    If Not rd.IsDBNull(7) Then
                        r.Args.Add(New RoutineArg With {.Name = If(rd.IsDBNull(5), "", rd.GetString(5)), .Mode = rd.GetString(6), .Type = rd.GetString(7)})
                    End If
                End While
            End Using
        End Using
        If r IsNot Nothing Then
            ' pronargdefaults: the last N input arguments have defaults
            Dim inputs = r.Args.Where(Function(a) a.IsInput).ToList()
            For i = Math.Max(0, inputs.Count - defaults) To inputs.Count - 1
                inputs(i).HasDefault = True
            Next
        End If
        Return r
    End Function
End Class

Public Module Pg
    ''' <summary>A client value as a parameter of the routine's declared type, converted as SQL Server would.</summary>
    Public Function ToParameter(v As Object, pgType As String) As NpgsqlParameter
        Dim p As New NpgsqlParameter()
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case pgType
            Case "smallint"
                p.NpgsqlDbType = NpgsqlDbType.Smallint : If Not isNull Then v = CShort(Conv.ToLong(v))
            Case "integer"
                p.NpgsqlDbType = NpgsqlDbType.Integer : If Not isNull Then v = CInt(Conv.ToLong(v))
            Case "bigint"
                p.NpgsqlDbType = NpgsqlDbType.Bigint : If Not isNull Then v = Conv.ToLong(v)
            Case "numeric"
                p.NpgsqlDbType = NpgsqlDbType.Numeric : If Not isNull Then v = Conv.ToDecimal(v)
            Case "money"
                p.NpgsqlDbType = NpgsqlDbType.Money : If Not isNull Then v = Conv.ToDecimal(v)
            Case "real"
                p.NpgsqlDbType = NpgsqlDbType.Real : If Not isNull Then v = CSng(Conv.ToDouble(v))
            Case "double precision"
                p.NpgsqlDbType = NpgsqlDbType.Double : If Not isNull Then v = Conv.ToDouble(v)
            Case "boolean"
                p.NpgsqlDbType = NpgsqlDbType.Boolean : If Not isNull Then v = Conv.ToBool(v)
            Case "date"
                p.NpgsqlDbType = NpgsqlDbType.Date : If Not isNull Then v = DateTime.SpecifyKind(Conv.ToDateTime(v).Date, DateTimeKind.Unspecified)
            Case "timestamp without time zone"
                p.NpgsqlDbType = NpgsqlDbType.Timestamp : If Not isNull Then v = DateTime.SpecifyKind(Conv.ToDateTime(v), DateTimeKind.Unspecified)
            Case "timestamp with time zone"
                p.NpgsqlDbType = NpgsqlDbType.TimestampTz
                If TypeOf v Is DateTimeOffset Then
                    v = CType(v, DateTimeOffset).UtcDateTime
                ElseIf Not isNull Then
                    v = DateTime.SpecifyKind(Conv.ToDateTime(v), DateTimeKind.Local).ToUniversalTime()
                End If
            Case "time without time zone"
                p.NpgsqlDbType = NpgsqlDbType.Time
                If Not isNull AndAlso Not TypeOf v Is TimeSpan Then v = Conv.ToDateTime(If(TypeOf v Is String, "1900-01-01 " & CStr(v), v)).TimeOfDay
            Case "bytea"
                p.NpgsqlDbType = NpgsqlDbType.Bytea
                If Not isNull AndAlso Not TypeOf v Is Byte() Then
                    Throw New SqlServerError("Implicit conversion from data type nvarchar to varbinary(max) is not allowed. Use the CONVERT function to run this query.", 257)
                End If
            Case "uuid"
                p.NpgsqlDbType = NpgsqlDbType.Uuid : If Not isNull AndAlso Not TypeOf v Is Guid Then v = Guid.Parse(Conv.ToText(v))
            Case Else
                ' text, character varying, character and anything else: text that PostgreSQL reads as the type
                p.NpgsqlDbType = NpgsqlDbType.Unknown : If Not isNull Then v = Conv.ToText(v)
        End Select
        p.Value = If(isNull, DBNull.Value, v)
        Return p
    End Function

    ''' <summary>How a result column is described to the client.</summary>
    Public Function ColumnType(rd As NpgsqlDataReader, i As Integer) As TypeInfo
        Dim t = rd.GetFieldType(i)
        Dim name = rd.GetDataTypeName(i)
        ' SQL Server describes a smallint column as a 2-byte integer, but here it goes out as a
        ' 4-byte int, so the client reads Int32 where SQL Server would give Int16.
        If t Is GetType(Short) OrElse t Is GetType(Integer) Then Return TypeInfo.Make(TypeInfo.INTN, 4)
        If t Is GetType(Long) Then Return TypeInfo.Make(TypeInfo.INTN, 8)
        ' SQL Server sends real as a 4-byte float, but here it goes out as an 8-byte float, so the
        ' client reads Double where SQL Server would give Single.
        If t Is GetType(Single) OrElse t Is GetType(Double) Then Return TypeInfo.Make(TypeInfo.FLTN, 8)
        If t Is GetType(Boolean) Then Return TypeInfo.Make(TypeInfo.BITN, 1)
        If t Is GetType(DateTime) OrElse t Is GetType(DateOnly) OrElse t Is GetType(DateTimeOffset) Then Return TypeInfo.Make(TypeInfo.DATETIMN, 8)
        If t Is GetType(Byte()) Then Return TypeInfo.Make(TypeInfo.BIGVARBIN, &HFFFF)
        If t Is GetType(Decimal) Then
            If name = "money" Then Return TypeInfo.Make(TypeInfo.MONEYN, 8)
            Dim m = Regex.Match(name, "^numeric\((\d+),(\d+)\)$")
            If m.Success AndAlso CInt(m.Groups(1).Value) <= 38 Then
                Dim precision = CInt(m.Groups(1).Value)
                Return TypeInfo.Make(TypeInfo.DECIMALN, TypeInfo.DecimalSize(precision), precision, CInt(m.Groups(2).Value))
            End If
            Return TypeInfo.Make(TypeInfo.FLTN, 8)
        End If
        Return TypeInfo.Make(TypeInfo.NVARCHAR, &HFFFF)
    End Function

    ''' <summary>
    ''' Runs a command and sends each result set (COLMETADATA, ROWs, then DONE or DONEINPROC with
    ''' DONE_MORE|DONE_COUNT). Returns the rows that INSERT/UPDATE/DELETE statements changed, or -1.
    ''' </summary>
    Public Function SendResults(w As TdsWriter, cmd As NpgsqlCommand, inProc As Boolean) As Long
        Using rd = cmd.ExecuteReader()
            Do
                If rd.FieldCount > 0 Then
                    Dim cols As New List(Of TdsColumn)
                    For i = 0 To rd.FieldCount - 1
                        ' PostgreSQL calls an unnamed column ?column?; SQL Server leaves it without a name
                        Dim name = rd.GetName(i)
                        cols.Add(New TdsColumn With {.Name = If(name = "?column?", "", name), .Type = ColumnType(rd, i)})
                    Next
                    Tokens.ColMetadata(w, cols)
                    Dim count As Long = 0
                    Dim values(cols.Count - 1) As Object
                    While rd.Read()
                        rd.GetValues(values)
                        Tokens.Row(w, cols, values)
                        count += 1
                    End While
                    Tokens.Done(w, If(inProc, TOKEN_DONEINPROC, TOKEN_DONE), DONE_MORE Or DONE_COUNT, CMD_SELECT, count)
                End If
            Loop While rd.NextResult()
            Return rd.RecordsAffected
        End Using
    End Function

    Private ReadOnly BackupPattern As New Regex("^\s*backup\s+database\s+(\S+)\s+to\s+disk\s*=\s*N?'(.*)'\s*;?\s*$",
                                                RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>The file of a BACKUP DATABASE statement (backslashes read as folder separators), or Nothing.</summary>
    Public Function BackupFile(sql As String) As String
        Dim m = BackupPattern.Match(sql)
        If Not m.Success Then Return Nothing
        Dim path = m.Groups(2).Value.Replace("''", "'").Replace("\", "/")
        Return Regex.Replace(path, "/{2,}", "/")
    End Function

    ''' <summary>Writes the database to a file with pg_dump; its complaint becomes the error.</summary>
    Public Sub Backup(builder As NpgsqlConnectionStringBuilder, file As String)
        ' With no format option, pg_dump writes a plain SQL script, not a SQL Server backup set,
        ' so RESTORE DATABASE cannot read the file this produces.
        Dim psi As New ProcessStartInfo("pg_dump") With {.RedirectStandardError = True, .RedirectStandardOutput = True, .UseShellExecute = False}
        For Each a In {"-h", builder.Host, "-p", builder.Port.ToString(), "-U", builder.Username, "-d", builder.Database, "-f", file}
            psi.ArgumentList.Add(a)
        Next
        psi.Environment("PGPASSWORD") = builder.Password
        Using p = Process.Start(psi)
            Dim errText = p.StandardError.ReadToEnd()
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then
                Throw New SqlServerError(String.Format("Cannot open backup device '{0}'. {1}", file, errText.Trim()), 3201)
            End If
        End Using
    End Sub
End Module
