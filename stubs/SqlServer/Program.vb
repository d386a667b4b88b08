' SQL Server stand-in (main file). A TDS 7.4 server on 127.0.0.1 for System.Data.SqlClient (Mono's
' included) that runs every statement on PostgreSQL 15 and answers as SQL Server would. Any login is
' accepted. Settings: SqlServer.settings (or the file named by the first argument): Port, Postgres
' (server connection without database), Database, Schema (T-SQL file, relative to the settings file).
' On start a missing database is created (citext) and Schema is run, GO separating batches; if a
' batch fails the database is dropped again and the program exits with code 1. Environment variable
' SQLSTANDIN_TRACE=1 prints every PostgreSQL statement on stderr.
'
' T-SQL subset it supports (write db/schema.sql and its procedures within it):
'  Names      dbo. prefixes, [bracketed] names, #temp tables; names compare without regard to case.
'  Types      int, bigint, smallint, tinyint, bit, float, real, decimal/numeric(p,s), money, datetime,
'             smalldatetime, date, char/nchar/varchar/nvarchar(n|max), text, ntext, uniqueidentifier,
'             image, varbinary. Text compares and LIKEs without regard to case (a number LIKEs as its text); bit takes 1 and 0.
'  DDL        CREATE TABLE (IDENTITY(s,i), DEFAULT, NULL/NOT NULL, PRIMARY KEY, UNIQUE, FOREIGN KEY,
'             CHECK), ALTER TABLE ... ADD, CREATE INDEX, CREATE VIEW, DROP, SET IDENTITY_INSERT,
'             CREATE FUNCTION name(@a type, ...) RETURNS type AS BEGIN RETURN expr END (scalar only),
'             CREATE/ALTER PROCEDURE name @p type [= default] [OUTPUT], ... AS [BEGIN] body [END].
'  Statements SELECT (TOP n, DISTINCT, joins, subqueries, UNION, GROUP BY, ROW_NUMBER() OVER (...)),
'             INSERT [INTO] ... VALUES | SELECT, UPDATE ... SET ... WHERE (no UPDATE ... FROM join),
'             DELETE [FROM], several statements per batch with or without semicolons.
'  Procedure  DECLARE @v type [= expr]; SET @v = expr; SELECT @v = expr, ... [FROM ...];
'  bodies     IF [NOT] EXISTS (...) / IF cond ... [ELSE ...]; WHILE cond; BEGIN ... END; RETURN [n];
'             EXEC proc [@p =] value [OUTPUT], ...; EXEC (@sql); EXEC sp_executesql @sql,
'             N'@x int OUTPUT, ...', @x = @y OUTPUT; RAISERROR(msg, severity, state); SET NOCOUNT;
'             SELECTs that return rows become result sets. BEGIN TRAN/COMMIT/ROLLBACK are ignored.
'  Functions  ISNULL, GETDATE, GETUTCDATE, DATEDIFF, DATEADD, DATEPART (year quarter month day week
'             weekday dayofyear hour minute second ms, with their short forms), YEAR, MONTH, DAY,
'             CONVERT(type, x [, date style 100-126]), CAST(x AS type), LEN, CHARINDEX, LEFT, RIGHT,
'             SUBSTRING, UPPER, LOWER, LTRIM, RTRIM, REPLACE, REPLICATE, SPACE, CHAR, ROUND, IIF,
'             COALESCE, NULLIF, COUNT (int), SUM, MIN, MAX, AVG, NEWID, @@IDENTITY, SCOPE_IDENTITY,
'             @@ROWCOUNT; + joins strings; datetime + n adds days; '...' text converts to datetime.
'  Not        cursors, table variables, TRY/CATCH, GOTO, BREAK, triggers, SET ROWCOUNT, OUTPUT
'  supported  clauses, MERGE, UPDATE/DELETE with FROM joins, sysobjects or OBJECT_ID checks.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql

Module Program
    Friend PgConn As String

    ' Helpers the translated SQL calls; run on every start.
    ReadOnly Support As String() = {
        "CREATE EXTENSION IF NOT EXISTS citext",
        "CREATE TABLE IF NOT EXISTS tsql_columns (tbl text, col text, name text, type text, PRIMARY KEY (tbl, col))",
        "CREATE TABLE IF NOT EXISTS tsql_procs (name text PRIMARY KEY, source text)",
        "CREATE OR REPLACE FUNCTION tsql_identity() RETURNS numeric LANGUAGE plpgsql AS $$BEGIN RETURN lastval(); EXCEPTION WHEN OTHERS THEN RETURN NULL; END$$",
        "CREATE OR REPLACE FUNCTION tsql_concat(text, text) RETURNS citext LANGUAGE sql IMMUTABLE AS 'SELECT CAST($1 || $2 AS citext)'",
        "CREATE OR REPLACE FUNCTION tsql_adddays(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 + $2 * interval ''1 day'''",
        "CREATE OR REPLACE FUNCTION tsql_subdays(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 - $2 * interval ''1 day'''",
        "CREATE OR REPLACE FUNCTION tsql_datediff(p text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$SELECT CASE p
            WHEN 'year' THEN date_part('year', b)::int - date_part('year', a)::int
            WHEN 'quarter' THEN (date_part('year', b)::int - date_part('year', a)::int) * 4 + date_part('quarter', b)::int - date_part('quarter', a)::int
            WHEN 'month' THEN (date_part('year', b)::int - date_part('year', a)::int) * 12 + date_part('month', b)::int - date_part('month', a)::int
            WHEN 'week' THEN ((b::date - date_part('dow', b)::int) - (a::date - date_part('dow', a)::int)) / 7
            WHEN 'hour' THEN (extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)::int
            WHEN 'minute' THEN (extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::int
            WHEN 'second' THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))::int
            WHEN 'ms' THEN (extract(epoch FROM b - a) * 1000)::int
            ELSE b::date - a::date END$$",
        "CREATE OR REPLACE FUNCTION tsql_dateadd(p text, n integer, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$SELECT d + n * CASE p
            WHEN 'year' THEN interval '1 year' WHEN 'quarter' THEN interval '3 months' WHEN 'month' THEN interval '1 month'
            WHEN 'week' THEN interval '7 days' WHEN 'hour' THEN interval '1 hour' WHEN 'minute' THEN interval '1 minute'
            WHEN 'second' THEN interval '1 second' WHEN 'ms' THEN interval '1 millisecond' ELSE interval '1 day' END$$",
        "CREATE OR REPLACE FUNCTION tsql_datepart(p text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$SELECT CASE p
            WHEN 'weekday' THEN date_part('dow', d)::int + 1
            WHEN 'dayofyear' THEN date_part('doy', d)::int
            WHEN 'week' THEN (date_part('doy', d)::int + date_part('dow', date_trunc('year', d))::int - 1) / 7 + 1
            WHEN 'ms' THEN date_part('milliseconds', d)::int % 1000
            ELSE date_part(p, d)::int END$$",
        "CREATE OR REPLACE FUNCTION tsql_resync() RETURNS void LANGUAGE plpgsql AS $$DECLARE r record; m bigint; BEGIN
            FOR r IN SELECT table_name, column_name FROM information_schema.columns WHERE table_schema = 'public' AND is_identity = 'YES' LOOP
                EXECUTE format('SELECT max(%I) FROM %I', r.column_name, r.table_name) INTO m;
                IF m IS NOT NULL THEN PERFORM setval(pg_get_serial_sequence(quote_ident(r.table_name), r.column_name), m); END IF;
            END LOOP; END$$",
        "DO $$BEGIN IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
            CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
            CREATE OPERATOR + (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = tsql_adddays);
            CREATE OPERATOR - (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = tsql_subdays);
            END IF; END$$",
        "CREATE OR REPLACE FUNCTION tsql_intlike(integer, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT CAST($1 AS text) LIKE $2'",
        "DO $$BEGIN IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '~~' AND oprleft = 'integer'::regtype) THEN
            CREATE OPERATOR ~~ (LEFTARG = integer, RIGHTARG = text, FUNCTION = tsql_intlike);
            END IF; END$$"}

    Function Main(args As String()) As Integer
        AppContext.SetSwitch("Npgsql.EnableSqlRewriting", False)
        Dim settingsFile = If(args.Length > 0, args(0), If(IO.File.Exists("SqlServer.settings"), "SqlServer.settings",
            Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "SqlServer.settings")))
        settingsFile = Path.GetFullPath(settingsFile)
        Dim cfg As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line In IO.File.ReadAllLines(settingsFile)
            Dim l = line.Trim(), p = l.IndexOf("="c)
            If l.StartsWith("#") OrElse p < 0 Then Continue For
            cfg(l.Substring(0, p).Trim()) = l.Substring(p + 1).Trim()
        Next
        Dim port = CInt(cfg("Port")), db = cfg("Database").ToLowerInvariant(), created = False
        Dim csb As New NpgsqlConnectionStringBuilder(cfg("Postgres")) With {.Database = "postgres"}
        Dim admin = csb.ConnectionString
        Using adm As New NpgsqlConnection(admin), cmd As New NpgsqlCommand("SELECT count(*) FROM pg_database WHERE datname = $1", adm)
            adm.Open()
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = db})
            If CLng(cmd.ExecuteScalar()) = 0 Then
                Using c2 As New NpgsqlCommand("CREATE DATABASE " & QuoteName(db), adm) : c2.ExecuteNonQuery() : End Using
                created = True
            End If
        End Using
        Dim tz = TimeZoneInfo.Local.Id
        csb.Database = db
        csb.Options = "-c DateStyle=ISO,MDY" & If(tz.Contains("/") OrElse tz = "UTC", " -c TimeZone=" & tz, "")
        PgConn = csb.ConnectionString
        Try
            Using s As New Session()
                For Each sql In Support : s.Exec(sql, New Ctx()) : Next
                s.Pg.ReloadTypes()                              ' citext may be new
                If created Then LoadSchema(s, Path.Combine(Path.GetDirectoryName(settingsFile), cfg("Schema")))
                Catalog.Load(s.Pg)
                Procs.Load(s.Pg)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: " & ex.Message)
            If created Then
                NpgsqlConnection.ClearAllPools()
                Using adm As New NpgsqlConnection(admin), cmd As New NpgsqlCommand("DROP DATABASE " & QuoteName(db) & " WITH (FORCE)", adm)
                    adm.Open() : cmd.ExecuteNonQuery()
                End Using
            End If
            Return 1
        End Try
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Do
            Dim c = listener.AcceptTcpClient()
            Dim th As New Thread(Sub() Serve(c)) With {.IsBackground = True}
            th.Start()
        Loop
    End Function

    Sub LoadSchema(s As Session, schemaFile As String)
        Dim errs = 0, n = 0
        For Each b In Regex.Split(IO.File.ReadAllText(schemaFile), "^[ \t]*GO[ \t]*(?:--[^\n]*)?\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            n += 1
            If b.Trim() = "" Then Continue For
            Try
                s.RunBatch(b, New Frame())
            Catch ex As Exception
                errs += 1
                Dim pe = TryCast(ex, PostgresException), first = b.Split(vbLf(0)).FirstOrDefault(Function(l) l.Trim() <> "" AndAlso Not l.Trim().StartsWith("--"))
                Console.Error.WriteLine("schema batch " & n & " failed: " & If(pe IsNot Nothing, pe.MessageText, ex.Message) & vbLf & "    at: " & first)
            End Try
        Next
        If errs > 0 Then Throw New TsqlError(errs & " batch(es) of " & schemaFile & " failed; the database was not kept.")
        s.Scalar("SELECT tsql_resync()", New Ctx())
    End Sub

    ' One client connection: requests answered in turn until the client closes the socket.
    Sub Serve(c As TcpClient)
        Dim sess As Session = Nothing
        Try
            c.NoDelay = True
            Dim s = c.GetStream()
            Do
                Dim type As Byte, status As Byte
                Dim m = ReadMessage(s, type, status)
                If m Is Nothing Then Exit Do
                Dim o As New TdsOut()
                Select Case type
                    Case &H12 : o.B(Prelogin)
                    Case &H10
                        If sess Is Nothing Then sess = New Session()
                        o.B(Login())
                    Case &H1
                        sess.Begin(o, (status And 8) <> 0)
                        Dim h = BitConverter.ToInt32(m, 0)
                        sess.Batch(Text.Encoding.Unicode.GetString(m, h, m.Length - h))
                    Case &H3
                        sess.Begin(o, (status And 8) <> 0)
                        sess.Rpc(m)
                    Case &H6 : o.Done(&HFD, &H20, 0, 0)                ' ATTENTION
                    Case Else : o.Done(&HFD, 0, 0, 0)                   ' transaction manager and others
                End Select
                WriteMessage(s, o.S.ToArray())
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine("connection closed: " & ex.Message)
        Finally
            If sess IsNot Nothing Then sess.Dispose()
            c.Close()
        End Try
    End Sub
End Module

' Declared T-SQL types and names of table and view columns (table tsql_columns), for result typing.
Friend Module Catalog
    ReadOnly Tables As New Dictionary(Of String, Dictionary(Of String, String()))(StringComparer.OrdinalIgnoreCase)

    Function Find(tbl As String, col As String) As String()
        If String.IsNullOrEmpty(tbl) OrElse String.IsNullOrEmpty(col) Then Return Nothing
        Dim t As Dictionary(Of String, String()) = Nothing, r As String() = Nothing
        SyncLock Tables
            If Tables.TryGetValue(tbl, t) AndAlso t.TryGetValue(col, r) Then Return r
        End SyncLock
        Return Nothing
    End Function

    Sub Remember(tbl As String, name As String, type As String)
        SyncLock Tables
            If Not Tables.ContainsKey(tbl) Then Tables(tbl) = New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
            Tables(tbl)(name) = {name, type}
        End SyncLock
    End Sub

    Sub Add(tbl As String, cols As List(Of String()), pg As NpgsqlConnection)
        For Each c In cols
            Using cmd As New NpgsqlCommand("INSERT INTO tsql_columns VALUES ($1, $2, $3, $4) ON CONFLICT (tbl, col) DO UPDATE SET name = EXCLUDED.name, type = EXCLUDED.type", pg)
                For Each v In {tbl.ToLowerInvariant(), c(0).ToLowerInvariant(), c(0), c(1)} : cmd.Parameters.Add(New NpgsqlParameter With {.Value = v}) : Next
                cmd.ExecuteNonQuery()
            End Using
            Remember(tbl, c(0), c(1))
        Next
    End Sub

    Sub Remove(tbl As String, pg As NpgsqlConnection)
        Using cmd As New NpgsqlCommand("DELETE FROM tsql_columns WHERE tbl = $1", pg)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = tbl.ToLowerInvariant()}) : cmd.ExecuteNonQuery()
        End Using
        SyncLock Tables : Tables.Remove(tbl) : End SyncLock
    End Sub

    Sub Load(pg As NpgsqlConnection)
        Using cmd As New NpgsqlCommand("SELECT tbl, name, type FROM tsql_columns", pg), r = cmd.ExecuteReader()
            While r.Read() : Remember(r.GetString(0), r.GetString(1), r.GetString(2)) : End While
        End Using
    End Sub
End Module

' Stored procedures: T-SQL source kept in table tsql_procs, parsed once, interpreted at each call.
Friend Module Procs
    ReadOnly Defs As New Dictionary(Of String, ProcDef)(StringComparer.OrdinalIgnoreCase)

    Function GetDef(name As String) As ProcDef
        Dim p As ProcDef = Nothing
        SyncLock Defs : Defs.TryGetValue(name, p) : End SyncLock
        Return p
    End Function

    Sub Store(src As String, pg As NpgsqlConnection)
        Dim p = Parse.Proc(src)
        Using cmd As New NpgsqlCommand("INSERT INTO tsql_procs VALUES ($1, $2) ON CONFLICT (name) DO UPDATE SET source = EXCLUDED.source", pg)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = p.Name.ToLowerInvariant()})
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = src})
            cmd.ExecuteNonQuery()
        End Using
        SyncLock Defs : Defs(p.Name) = p : End SyncLock
    End Sub

    Sub Remove(name As String, pg As NpgsqlConnection)
        Using cmd As New NpgsqlCommand("DELETE FROM tsql_procs WHERE name = $1", pg)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = name.ToLowerInvariant()}) : cmd.ExecuteNonQuery()
        End Using
        SyncLock Defs : Defs.Remove(name) : End SyncLock
    End Sub

    Sub Load(pg As NpgsqlConnection)
        Using cmd As New NpgsqlCommand("SELECT source FROM tsql_procs", pg), r = cmd.ExecuteReader()
            While r.Read()
                Dim p = Parse.Proc(r.GetString(0))
                SyncLock Defs : Defs(p.Name) = p : End SyncLock
            End While
        End Using
    End Sub
End Module
