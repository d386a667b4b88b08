' SQL Server stand-in: runs T-SQL batches and stored procedures for one client connection.
' A batch is split into statements; control flow (DECLARE, SET, IF/ELSE, WHILE, BEGIN/END, RETURN,
' EXEC) is interpreted here, and each plain statement is translated and run on PostgreSQL. Result
' sets, row counts, OUTPUT values and errors go back to the client as TDS tokens.
Imports Npgsql

Friend Class TVar
    Public Type As String, Value As Object
    Sub New(t As String, v As Object)
        Type = t : Value = v
    End Sub
End Class

Friend Class Frame
    Public Vars As New Dictionary(Of String, TVar)(StringComparer.OrdinalIgnoreCase)
    Public InProc As Boolean, Returned As Boolean, Status As Integer
    Public Temps As New List(Of String)
End Class

Friend Class Node
    Public Kind As String, T As List(Of Tok), Body As Node, ElseBody As Node, Kids As List(Of Node), Src As String
End Class

Friend Class Arg
    Public Name As String = "", Value As Object = DBNull.Value, IsOut As Boolean, Missing As Boolean
    Public VarName As String, Bound As String
End Class

Friend Class ProcDef
    Public Name As String, Body As Node
    Public Params As New List(Of (Name As String, Type As String, Def As List(Of Tok), IsOut As Boolean))
End Class

' Splitting T-SQL text into statements and blocks.
Friend Module Parse
    ReadOnly Starts As New HashSet(Of String) From {"SELECT", "INSERT", "UPDATE", "DELETE", "SET", "DECLARE", "IF", "ELSE", "WHILE",
        "BEGIN", "END", "RETURN", "EXEC", "EXECUTE", "PRINT", "CREATE", "ALTER", "DROP", "TRUNCATE", "RAISERROR", "BREAK", "CONTINUE",
        "COMMIT", "ROLLBACK", "USE", "GO"}

    Function Batch(text As String) As List(Of Node)
        Dim t = Tokenize(text), i = 0, r As New List(Of Node)
        While i < t.Count : r.Add(Stmt(t, i, text)) : End While
        Return r
    End Function

    Function Stmt(t As List(Of Tok), ByRef i As Integer, src As String) As Node
        Dim k = t(i), n As New Node With {.Kind = k.Up}
        If k.Text = ";" Then i += 1 : n.Kind = "NOP" : Return n
        Dim nx = If(i + 1 < t.Count, t(i + 1), New Tok("o"c, ""))
        If k.W("BEGIN") AndAlso nx.W("TRAN", "TRANSACTION") Then
            n.Kind = "NOP" : i += 2
            If i < t.Count AndAlso t(i).Kind = "w"c AndAlso Not Starts.Contains(t(i).Up) Then i += 1
            Return n
        End If
        If k.W("BEGIN") Then
            If nx.W("TRY", "CATCH") Then Throw New TsqlError("BEGIN TRY/CATCH is not supported by the stand-in.")
            n.Kind = "BLOCK" : n.Kids = New List(Of Node) : i += 1
            While i < t.Count AndAlso Not t(i).W("END") : n.Kids.Add(Stmt(t, i, src)) : End While
            If i >= t.Count Then Throw New TsqlError("Incorrect syntax: BEGIN without END.")
            i += 1
            Return n
        End If
        If k.W("IF", "WHILE") Then
            i += 1 : n.T = Read(t, i, "IF")
            If i >= t.Count Then Throw New TsqlError("Incorrect syntax near the end of " & k.Up & ".")
            n.Body = Stmt(t, i, src)
            While i < t.Count AndAlso t(i).Text = ";" : i += 1 : End While
            If k.W("IF") AndAlso i < t.Count AndAlso t(i).W("ELSE") Then i += 1 : n.ElseBody = Stmt(t, i, src)
            Return n
        End If
        If k.W("CREATE", "ALTER") AndAlso nx.W("PROC", "PROCEDURE", "FUNCTION", "VIEW", "TRIGGER") Then
            n.T = t.GetRange(i, t.Count - i) : n.Src = src.Substring(k.Pos) : i = t.Count
            Return n
        End If
        i += 1
        n.T = New List(Of Tok) From {k}
        n.T.AddRange(Read(t, i, k.Up))
        If k.Kind <> "w"c Then n.Kind = "SQL"
        Return n
    End Function

    ' The tokens of one statement, up to ";" or the word that starts the next statement.
    Function Read(t As List(Of Tok), ByRef i As Integer, kind As String) As List(Of Tok)
        Dim r As New List(Of Tok), d = 0, cs = 0, seen = False, vals = False
        While i < t.Count
            Dim k = t(i)
            If k.Kind = "o"c Then
                If k.Text = "(" Then d += 1
                If k.Text = ")" Then d -= 1
                If k.Text = ";" AndAlso d = 0 Then i += 1 : Exit While
            ElseIf k.Kind = "w"c AndAlso d = 0 Then
                Dim u = k.Up, prev = If(r.Count > 0, r(r.Count - 1).Up, kind)
                If u = "CASE" Then cs += 1
                If u = "END" AndAlso cs > 0 Then
                    cs -= 1
                ElseIf u = "VALUES" Then
                    vals = True
                ElseIf Starts.Contains(u) AndAlso Not (u = "ELSE" AndAlso cs > 0) AndAlso Not ((u = "DELETE" OrElse u = "UPDATE") AndAlso (prev = "ON" OrElse prev = "FOR")) Then
                    Dim part = (u = "SELECT" AndAlso (prev = "UNION" OrElse prev = "ALL" OrElse prev = "EXCEPT" OrElse prev = "INTERSECT")) OrElse
                        ((u = "DROP" OrElse u = "ALTER") AndAlso kind = "ALTER")
                    If Not seen AndAlso ((u = "SELECT" AndAlso kind = "INSERT" AndAlso Not vals) OrElse (u = "SET" AndAlso kind = "UPDATE") OrElse
                        (kind = "WITH" AndAlso (u = "SELECT" OrElse u = "INSERT" OrElse u = "UPDATE" OrElse u = "DELETE"))) Then
                        part = True : seen = True
                    End If
                    If Not part Then Exit While
                End If
            End If
            r.Add(k) : i += 1
        End While
        Return r
    End Function

    ' CREATE PROCEDURE name [(] @p type [= default] [OUTPUT], ... [)] [WITH ...] AS body
    Function Proc(src As String) As ProcDef
        Dim t = Tokenize(src), i = 2, p As New ProcDef
        If t(i).Up = "DBO" AndAlso t(i + 1).Text = "." Then i += 2
        p.Name = t(i).Text : i += 1
        Dim paren = t(i).Text = "("
        If paren Then i += 1
        While t(i).Kind = "v"c
            Dim nm = t(i).Text, ty As String = Nothing, def As List(Of Tok) = Nothing, isOut = False
            i += 1
            If t(i).W("AS") Then i += 1
            i = ParseType(t, i, ty)
            If t(i).Text = "=" Then
                i += 1 : def = New List(Of Tok)
                While Not (t(i).Text = "," OrElse t(i).Text = ")" OrElse t(i).W("OUTPUT", "OUT", "READONLY", "AS", "WITH"))
                    def.Add(t(i)) : i += 1
                End While
            End If
            While t(i).W("OUTPUT", "OUT", "READONLY")
                If Not t(i).W("READONLY") Then isOut = True
                i += 1
            End While
            p.Params.Add((nm, ty, def, isOut))
            If t(i).Text = "," Then i += 1
        End While
        If paren AndAlso t(i).Text = ")" Then i += 1
        If t(i).W("WITH") Then
            While Not t(i).W("AS") : i += 1 : End While
        End If
        If Not t(i).W("AS") Then Throw New TsqlError("Incorrect syntax near '" & t(i).Text & "' in procedure " & p.Name & ".")
        i += 1
        p.Body = New Node With {.Kind = "BLOCK", .Kids = New List(Of Node)}
        While i < t.Count : p.Body.Kids.Add(Stmt(t, i, src)) : End While
        Return p
    End Function
End Module

Friend Class Session
    Implements IDisposable
    Public Pg As NpgsqlConnection
    Public Out As TdsOut              ' Nothing while the schema loads: results are dropped
    Public NoCount As Boolean, RowCount As Long, CurProc As String = ""

    Sub New()
        Pg = New NpgsqlConnection(PgConn) : Pg.Open()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Pg.Dispose()
    End Sub

    ' Before each request; on RESETCONNECTION (a pooled connection's reuse) temp tables and SET options go.
    Sub Begin(o As TdsOut, reset As Boolean)
        Out = o
        If Pg.State <> Data.ConnectionState.Open Then Pg.Dispose() : Pg = New NpgsqlConnection(PgConn) : Pg.Open()
        If reset Then NoCount = False : Exec("DISCARD TEMP", New Ctx())
    End Sub

    ' A SQL batch (packet 0x01).
    Sub Batch(text As String)
        Try
            RunBatch(text, New Frame())
            Out.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            Fail(ex) : Out.Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    ' An RPC (packet 0x03): sp_executesql, or a stored procedure by name.
    Sub Rpc(m As Byte())
        Try
            Dim r As New TdsIn(m, BitConverter.ToInt32(m, 0)), nl = r.U16(), name = "", id = 0
            If nl = &HFFFF Then id = r.U16() Else name = r.Str(nl * 2)
            r.U16()
            Dim ps As New List(Of Arg), f As Frame
            While r.P < m.Length AndAlso m(r.P) <> &H80 AndAlso m(r.P) <> &HFF
                ps.Add(r.Param())
            End While
            name = name.Substring(name.LastIndexOf("."c) + 1).Trim("["c, "]"c)
            If id = 10 OrElse name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                f = ExecSql(Convert.ToString(ps(0).Value), If(ps.Count > 1, Convert.ToString(ps(1).Value), ""), ps.Skip(2).ToList())
            ElseIf id <> 0 Then
                Throw New TsqlError("Procedure id " & id & " is not supported by the stand-in.")
            Else
                f = CallProc(name, ps)
            End If
            Out.ReturnStatus(f.Status)
            For k = 0 To ps.Count - 1
                Dim v As TVar = Nothing
                If ps(k).IsOut AndAlso ps(k).Bound IsNot Nothing AndAlso f.Vars.TryGetValue(ps(k).Bound, v) Then Out.ReturnValue(k + 1, ps(k).Name, v.Type, v.Value)
            Next
            Out.Done(&HFE, 0, 0, 0)
        Catch ex As Exception
            Fail(ex) : Out.Done(&HFE, 2, 0, 0)
        End Try
    End Sub

    Sub Fail(ex As Exception)
        Dim pe = TryCast(ex, PostgresException)
        Out.Err(If(pe IsNot Nothing, pe.MessageText, ex.Message), 16, CurProc)
        CurProc = ""
    End Sub

    Sub RunBatch(text As String, f As Frame)
        For Each n In Parse.Batch(text)
            Run(n, f)
            If f.Returned Then Exit For
        Next
    End Sub

    Sub Run(n As Node, f As Frame)
        Select Case n.Kind
            Case "NOP", "PRINT", "USE", "COMMIT", "ROLLBACK", "GO"
            Case "BLOCK"
                For Each k In n.Kids
                    Run(k, f)
                    If f.Returned Then Return
                Next
            Case "IF"
                If Cond(n.T, f) Then
                    Run(n.Body, f)
                ElseIf n.ElseBody IsNot Nothing Then
                    Run(n.ElseBody, f)
                End If
            Case "WHILE"
                While Not f.Returned AndAlso Cond(n.T, f) : Run(n.Body, f) : End While
            Case "DECLARE" : DoDeclare(n.T, f)
            Case "SET" : DoSet(n.T, f)
            Case "RETURN"
                If n.T.Count > 1 Then f.Status = CInt(Eval(n.T, 1, n.T.Count, f, "int"))
                f.Returned = True
            Case "EXEC", "EXECUTE" : DoExec(n.T, f)
            Case "RAISERROR" : Raise(n.T, f)
            Case "CREATE", "ALTER" : Create(n, f)
            Case "DROP" : Drop(n.T, f)
            Case "SELECT"
                If IsSelSet(n.T) Then SelSet(n.T, f) Else RunSql(n.T, f)
            Case Else : RunSql(n.T, f)
        End Select
    End Sub

    Function NewCtx(f As Frame) As Ctx
        Return New Ctx With {.Vars = f.Vars, .RowCount = RowCount}
    End Function

    Shared ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") = "1"

    Function Command(sql As String, c As Ctx) As NpgsqlCommand
        If Trace Then Console.Error.WriteLine("pg: " & sql)
        Dim cmd As New NpgsqlCommand(sql, Pg)
        cmd.Parameters.AddRange(c.Prms.ToArray())
        Return cmd
    End Function

    Sub Exec(sql As String, c As Ctx)
        Using cmd = Command(sql, c) : cmd.ExecuteNonQuery() : End Using
    End Sub

    Function Scalar(sql As String, c As Ctx) As Object
        Using cmd = Command(sql, c)
            Return If(cmd.ExecuteScalar(), DBNull.Value)
        End Using
    End Function

    ' Value of the expression t(a..b-1), converted to the T-SQL type ty when one is given.
    Function Eval(t As List(Of Tok), a As Integer, b As Integer, f As Frame, ty As String) As Object
        Dim v As TVar = Nothing
        If b - a = 1 AndAlso t(a).Kind = "v"c AndAlso f.Vars.TryGetValue(t(a).Text, v) Then Return If(ty Is Nothing, v.Value, ToNet(ty, v.Value))
        Dim c = NewCtx(f), e = ToPgSql(t, a, b, c)
        If ty Is Nothing Then Return Scalar("SELECT " & e, c)
        Return ToNet(ty, Scalar("SELECT " & CastTo("(" & e & ")", ty), c))
    End Function

    Function Cond(t As List(Of Tok), f As Frame) As Boolean
        Dim c = NewCtx(f)
        Return CInt(Scalar("SELECT CASE WHEN " & ToPgSql(t, 0, t.Count, c) & " THEN 1 ELSE 0 END", c)) = 1
    End Function

    Function Var(f As Frame, name As String) As TVar
        Dim v As TVar = Nothing
        If Not f.Vars.TryGetValue(name, v) Then Throw New TsqlError("Must declare the scalar variable """ & name & """.")
        Return v
    End Function

    Sub DoDeclare(t As List(Of Tok), f As Frame)
        For Each r In Split(t, 1, t.Count)
            Dim j = r(0), ty As String = Nothing
            If t(j).Kind <> "v"c Then Throw New TsqlError("Incorrect syntax near '" & t(j).Text & "'.")
            Dim name = t(j).Text
            j += 1
            If t(j).W("AS") Then j += 1
            If t(j).W("TABLE", "CURSOR") Then Throw New TsqlError("DECLARE ... " & t(j).Up & " is not supported by the stand-in.")
            j = ParseType(t, j, ty)
            f.Vars(name) = New TVar(ty, If(j < r(1) AndAlso t(j).Text = "=", Eval(t, j + 1, r(1), f, ty), DBNull.Value))
        Next
    End Sub

    Sub DoSet(t As List(Of Tok), f As Frame)
        If t.Count > 2 AndAlso t(1).Kind = "v"c Then
            Dim v = Var(f, t(1).Text), op = t(2).Text
            If op = "=" Then
                v.Value = Eval(t, 3, t.Count, f, v.Type)
            Else                                   ' += -= *= /=
                Dim e As New List(Of Tok) From {t(1), New Tok("o"c, op.Substring(0, 1)), New Tok("o"c, "(")}
                e.AddRange(t.Skip(3)) : e.Add(New Tok("o"c, ")"))
                v.Value = Eval(e, 0, e.Count, f, v.Type)
            End If
            Return
        End If
        Dim w = String.Join(" ", t.Skip(1).Select(Function(k) k.Up))
        If w.StartsWith("NOCOUNT") Then NoCount = w.EndsWith("ON")
        If w.StartsWith("IDENTITY_INSERT") AndAlso w.EndsWith("OFF") Then Scalar("SELECT tsql_resync()", New Ctx())
        If w.StartsWith("ROWCOUNT") AndAlso w <> "ROWCOUNT 0" Then Throw New TsqlError("SET ROWCOUNT is not supported by the stand-in; use TOP.")
    End Sub

    ' Index of the first select-list item (after DISTINCT and TOP n).
    Function SelStart(t As List(Of Tok)) As Integer
        Dim j = 1
        If j < t.Count AndAlso t(j).W("DISTINCT", "ALL") Then j += 1
        If j + 1 < t.Count AndAlso t(j).W("TOP") Then j = If(t(j + 1).Text = "(", MatchingParen(t, j + 1, t.Count) + 1, j + 2)
        Return j
    End Function

    Function IsSelSet(t As List(Of Tok)) As Boolean
        Dim j = SelStart(t)
        Return j + 1 < t.Count AndAlso t(j).Kind = "v"c AndAlso Not t(j).Text.StartsWith("@@") AndAlso t(j + 1).Text = "="
    End Function

    ' SELECT @a = expr, ... [FROM ...]: each row assigns; the last row wins; no row leaves the values.
    Sub SelSet(t As List(Of Tok), f As Frame)
        Dim j = SelStart(t), d = 0, e = j
        While e < t.Count
            If t(e).Text = "(" Then d += 1
            If t(e).Text = ")" Then d -= 1
            If d = 0 AndAlso t(e).W("FROM", "WHERE", "ORDER", "GROUP", "UNION") Then Exit While
            e += 1
        End While
        Dim q = t.GetRange(0, j), vs As New List(Of TVar)
        For Each r In Split(t, j, e)
            Dim v = Var(f, t(r(0)).Text)
            If vs.Count > 0 Then q.Add(New Tok("o"c, ","))
            q.Add(New Tok("w"c, "CAST")) : q.Add(New Tok("o"c, "(")) : q.Add(New Tok("o"c, "("))
            q.AddRange(t.GetRange(r(0) + 2, r(1) - r(0) - 2))
            q.Add(New Tok("o"c, ")")) : q.Add(New Tok("w"c, "AS")) : q.AddRange(Tokenize(v.Type)) : q.Add(New Tok("o"c, ")"))
            vs.Add(v)
        Next
        q.AddRange(t.Skip(e))
        Dim c = NewCtx(f), n = 0L
        Using cmd = Command(ToPgSql(q, 0, q.Count, c), c), rd = cmd.ExecuteReader()
            While rd.Read()
                n += 1
                For k = 0 To vs.Count - 1 : vs(k).Value = ToNet(vs(k).Type, rd.GetValue(k)) : Next
            End While
        End Using
        RowCount = n
    End Sub

    Sub Done(f As Frame, cmd As Integer, n As Long)
        If Out IsNot Nothing Then Out.Done(If(f.InProc, &HFF, &HFD), If(NoCount, 1, &H11), cmd, n)
    End Sub

    ' A plain statement: translated and run; rows go to the client as a result set.
    Sub RunSql(t As List(Of Tok), f As Frame)
        Dim c = NewCtx(f), sql = ToPgSql(t, 0, t.Count, c)
        Dim cmdNo = If(t(0).W("INSERT"), &HC3, If(t(0).W("DELETE"), &HC4, If(t(0).W("UPDATE"), &HC5, 0)))
        Using cmd = Command(sql, c), r = cmd.ExecuteReader()
            If r.FieldCount > 0 Then
                RowCount = SendRows(r, t, f)
            Else
                RowCount = Math.Max(r.RecordsAffected, 0)
                If cmdNo <> 0 Then Done(f, cmdNo, RowCount)
            End If
        End Using
        If f.InProc AndAlso t(0).W("SELECT") Then          ' SELECT ... INTO #t lives as long as the procedure
            For j = 1 To t.Count - 2
                If t(j).W("INTO") AndAlso t(j + 1).Text.StartsWith("#") Then f.Temps.Add(t(j + 1).Text)
            Next
        End If
    End Sub

    Function SendRows(r As NpgsqlDataReader, t As List(Of Tok), f As Frame) As Long
        Dim sch = r.GetColumnSchema(), n = r.FieldCount
        Dim rows As New List(Of Object())
        While r.Read()
            Dim v(n - 1) As Object
            r.GetValues(v)
            For k = 0 To n - 1
                If TypeOf v(k) Is DateOnly Then v(k) = CType(v(k), DateOnly).ToDateTime(TimeOnly.MinValue)
            Next
            rows.Add(v)
        End While
        Dim names = Enumerable.Range(0, n).Select(Function(k) r.GetName(k)).ToArray()
        r.Close()
        If Out Is Nothing Then Return rows.Count
        Dim o As New TdsOut(), cl(n - 1) As String, sc(n - 1) As Integer, h = Hints(t, f, n)
        o.B(&H81) : o.U16(n)
        For i = 0 To n - 1
            Dim s = sch(i), bn = BaseName(s), decl = If(bn Is Nothing, Nothing, Catalog.Find(bn(0), bn(1))), pc = PgCls(s.DataTypeName)
            Dim dc = If(decl IsNot Nothing, Cls(decl(1)), h(i))
            cl(i) = If(dc IsNot Nothing AndAlso (dc = pc OrElse (pc = "smallint" AndAlso (dc = "bit" OrElse dc = "tinyint"))), dc, pc)
            If pc = "decimal" Then
                sc(i) = If(decl IsNot Nothing, Scale(decl(1)), If(s.NumericScale, 0))
                For Each row In rows
                    If TypeOf row(i) Is Decimal Then sc(i) = Math.Max(sc(i), (Decimal.GetBits(CDec(row(i)))(3) >> 16) And &HFF)
                Next
            End If
            o.I32(0) : o.U16(9) : o.TypeInfo(cl(i), sc(i)) : o.BVar(ColName(names(i), t, If(decl IsNot Nothing, decl(0), Nothing)))
        Next
        For Each row In rows
            o.B(&HD1)
            For i = 0 To n - 1 : o.Value(cl(i), row(i), sc(i)) : Next
        Next
        o.Done(If(f.InProc, &HFF, &HFD), If(NoCount, 1, &H11), &HC1, rows.Count)
        Out.B(o.S.ToArray())
        Return rows.Count
    End Function

    ' T-SQL types of select-list items that are a variable, CAST(x AS type) or CONVERT(type, x).
    Function Hints(t As List(Of Tok), f As Frame, n As Integer) As String()
        Dim h(n - 1) As String
        If Not t(0).W("SELECT") Then Return h
        Dim j = SelStart(t), d = 0, e = j
        While e < t.Count AndAlso Not (d = 0 AndAlso t(e).W("FROM", "INTO", "WHERE", "ORDER", "GROUP", "UNION"))
            If t(e).Text = "(" Then d += 1
            If t(e).Text = ")" Then d -= 1
            e += 1
        End While
        Dim items = Split(t, j, e)
        If items.Count <> n Then Return h
        For k = 0 To n - 1
            Dim a = items(k)(0), b = items(k)(1), v As TVar = Nothing, ty As String = Nothing
            If b - a >= 3 AndAlso t(b - 2).W("AS") Then b -= 2
            If b - a = 2 AndAlso t(a).Kind = "v"c Then b -= 1
            If b - a = 1 AndAlso t(a).Kind = "v"c AndAlso f.Vars.TryGetValue(t(a).Text, v) Then h(k) = Cls(v.Type)
            If b - a >= 6 AndAlso t(a).W("CAST") AndAlso t(b - 3).W("AS") Then h(k) = Cls(t(b - 2).Text)
            If b - a >= 6 AndAlso t(a).W("CONVERT") Then ParseType(t, a + 2, ty) : h(k) = Cls(ty)
        Next
        Return h
    End Function

    ' Table and column a result column comes from (PostgreSQL reports their OID and number).
    Shared ReadOnly Attrs As New Dictionary(Of Long, String())

    Function BaseName(s As Schema.NpgsqlDbColumn) As String()
        If s.TableOID = 0 OrElse Not s.ColumnAttributeNumber.HasValue Then Return Nothing
        Dim key = (CLng(s.TableOID) << 16) Or s.ColumnAttributeNumber.Value, r As String() = Nothing
        SyncLock Attrs
            If Attrs.TryGetValue(key, r) Then Return r
        End SyncLock
        Using cmd As New NpgsqlCommand("SELECT a.attnum, c.relname, a.attname FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid WHERE a.attrelid = $1 AND a.attnum > 0", Pg)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = s.TableOID, .NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Oid})
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    SyncLock Attrs : Attrs((CLng(s.TableOID) << 16) Or rd.GetInt16(0)) = {rd.GetString(1), rd.GetString(2)} : End SyncLock
                End While
            End Using
        End Using
        SyncLock Attrs
            Attrs.TryGetValue(key, r)
        End SyncLock
        Return r
    End Function

    Shared Function PgCls(n As String) As String
        n = If(n, "").ToLowerInvariant()
        Select Case True
            Case n = "integer" : Return "int"
            Case n = "smallint", n = "bigint", n = "real" : Return n
            Case n = "double precision" : Return "float"
            Case n.StartsWith("numeric") : Return "decimal"
            Case n = "boolean" : Return "bit"
            Case n.StartsWith("timestamp"), n = "date" : Return "datetime"
            Case n = "bytea" : Return "bin"
            Case n = "uuid" : Return "guid"
            Case Else : Return "str"
        End Select
    End Function

    ' A result column's name as the T-SQL text or the table declaration spells it.
    Shared Function ColName(pg As String, t As List(Of Tok), decl As String) As String
        For j = 1 To t.Count - 1
            If t(j - 1).W("AS") AndAlso t(j).Kind <> "o"c AndAlso t(j).Text.Equals(pg, StringComparison.OrdinalIgnoreCase) Then Return t(j).Text
        Next
        If decl IsNot Nothing Then Return decl
        For Each k In t
            If (k.Kind = "w"c OrElse k.Kind = "q"c) AndAlso k.Text.Equals(pg, StringComparison.OrdinalIgnoreCase) Then Return k.Text
        Next
        Return If(pg = "?column?" OrElse pg.StartsWith("tsql_"), "", pg)
    End Function

    Function CallProc(name As String, args As List(Of Arg)) As Frame
        Dim p = Procs.GetDef(name)
        If p Is Nothing Then Throw New TsqlError("Could not find stored procedure '" & name & "'.")
        Dim f As New Frame With {.InProc = True}, saveProc = CurProc
        CurProc = p.Name
        For k = 0 To p.Params.Count - 1
            Dim pp = p.Params(k), v As Object = DBNull.Value
            Dim a = args.FirstOrDefault(Function(x) x.Name.Equals(pp.Name, StringComparison.OrdinalIgnoreCase))
            If a Is Nothing AndAlso k < args.Count AndAlso args(k).Name = "" Then a = args(k)
            If a IsNot Nothing Then a.Bound = pp.Name
            If a IsNot Nothing AndAlso Not a.Missing Then
                v = a.Value
            ElseIf pp.Def IsNot Nothing Then
                v = Eval(pp.Def, 0, pp.Def.Count, New Frame(), pp.Type)
            ElseIf Not pp.IsOut Then
                Throw New TsqlError("Procedure or function '" & p.Name & "' expects parameter '" & pp.Name & "', which was not supplied.")
            End If
            f.Vars(pp.Name) = New TVar(pp.Type, ToNet(pp.Type, v))
        Next
        For Each a In args
            If a.Bound Is Nothing Then Throw New TsqlError(If(a.Name = "", "Too many arguments", a.Name & " is not a parameter") & " for procedure " & p.Name & ".")
        Next
        Dim saveNc = NoCount
        Try
            Run(p.Body, f)
            CurProc = saveProc
        Finally
            NoCount = saveNc
            DropTemps(f)
        End Try
        Return f
    End Function

    ' sp_executesql: the statement runs in a scope of its own with the declared parameters.
    Function ExecSql(stmt As String, decl As String, args As List(Of Arg)) As Frame
        Dim f As New Frame With {.InProc = True}, t = Tokenize(If(decl, "")), k = 0
        For Each r In Split(t, 0, t.Count)
            Dim name = t(r(0)).Text, ty As String = Nothing
            ParseType(t, If(t(r(0) + 1).W("AS"), r(0) + 2, r(0) + 1), ty)
            Dim a = args.FirstOrDefault(Function(x) x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
            If a Is Nothing AndAlso k < args.Count AndAlso args(k).Name = "" Then a = args(k)
            If a IsNot Nothing Then a.Bound = name
            f.Vars(name) = New TVar(ty, If(a Is Nothing OrElse a.Missing, DBNull.Value, ToNet(ty, a.Value)))
            k += 1
        Next
        Try
            RunBatch(stmt, f)
        Finally
            DropTemps(f)
        End Try
        Return f
    End Function

    Sub DropTemps(f As Frame)
        For Each n In f.Temps : Exec("DROP TABLE IF EXISTS " & QuoteName(n), New Ctx()) : Next
        f.Temps.Clear()
    End Sub

    ' EXEC (@sql) | EXEC [@rc =] proc [@p =] value [OUTPUT], ... | EXEC sp_executesql @sql, N'@p type ...', @p = value [OUTPUT], ...
    Sub DoExec(t As List(Of Tok), f As Frame)
        If t.Count > 1 AndAlso t(1).Text = "(" Then
            Dim d As New Frame With {.InProc = f.InProc}
            Try
                RunBatch(Convert.ToString(Eval(t, 2, MatchingParen(t, 1, t.Count), f, "nvarchar(max)")), d)
            Finally
                DropTemps(d)
            End Try
            Return
        End If
        Dim i = 1, rc As String = Nothing
        If t(i).Kind = "v"c AndAlso i + 1 < t.Count AndAlso t(i + 1).Text = "=" Then rc = t(i).Text : i += 2
        Dim name = t(i).Text
        i += 1
        While i + 1 < t.Count AndAlso t(i).Text = "." : name = t(i + 1).Text : i += 2 : End While
        Dim args As New List(Of Arg)
        For Each r In Split(t, i, t.Count)
            Dim a As New Arg, j = r(0), e = r(1)
            If t(j).Kind = "v"c AndAlso j + 1 < e AndAlso t(j + 1).Text = "=" Then a.Name = t(j).Text : j += 2
            If e - 1 > j AndAlso t(e - 1).W("OUTPUT", "OUT") Then a.IsOut = True : e -= 1
            If e - j = 1 AndAlso t(j).Kind = "v"c Then a.VarName = t(j).Text
            If e - j = 1 AndAlso t(j).W("DEFAULT") Then a.Missing = True Else a.Value = Eval(t, j, e, f, Nothing)
            args.Add(a)
        Next
        Dim g As Frame
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            g = ExecSql(Convert.ToString(args(0).Value), If(args.Count > 1, Convert.ToString(args(1).Value), ""), args.Skip(2).ToList())
        Else
            g = CallProc(name, args)
        End If
        For Each a In args
            Dim v As TVar = Nothing
            If a.IsOut AndAlso a.VarName IsNot Nothing AndAlso a.Bound IsNot Nothing AndAlso g.Vars.TryGetValue(a.Bound, v) Then
                Dim w = Var(f, a.VarName)
                w.Value = ToNet(w.Type, v.Value)
            End If
        Next
        If rc IsNot Nothing Then Var(f, rc).Value = ToNet(Var(f, rc).Type, g.Status)
    End Sub

    Sub Raise(t As List(Of Tok), f As Frame)
        Dim ar = Split(t, 2, MatchingParen(t, 1, t.Count))
        Dim k = 3, msg = Convert.ToString(Eval(t, ar(0)(0), ar(0)(1), f, Nothing))
        msg = Text.RegularExpressions.Regex.Replace(msg, "%[-+ 0#]*\d*[disuxXo]",
            Function(m)
                k += 1
                Return If(k - 1 < ar.Count, Convert.ToString(Eval(t, ar(k - 1)(0), ar(k - 1)(1), f, Nothing)), m.Value)
            End Function)
        Dim sev = Math.Min(18, Convert.ToInt32(Eval(t, ar(1)(0), ar(1)(1), f, "int")))
        If Out IsNot Nothing Then
            Out.Err(msg, sev, CurProc)
        ElseIf sev > 10 Then
            Throw New TsqlError(msg)
        End If
    End Sub

    Sub Create(n As Node, f As Frame)
        Dim t = n.T
        Select Case t(1).Up
            Case "PROC", "PROCEDURE" : Procs.Store(n.Src, Pg)
            Case "FUNCTION" : CreateFunction(t)
            Case "VIEW" : CreateView(t, f, t(0).W("ALTER"))
            Case "TRIGGER" : Throw New TsqlError("Triggers are not supported by the stand-in.")
            Case "TABLE" : CreateTable(t, f)
            Case Else : RunSql(t, f)
        End Select
    End Sub

    Shared Function NameAt(t As List(Of Tok), ByRef i As Integer) As String
        If t(i).Up = "DBO" AndAlso t(i + 1).Text = "." Then i += 2
        i += 1
        Return t(i - 1).Text
    End Function

    ' CREATE TABLE (declared types remembered in tsql_columns) and ALTER TABLE ... ADD.
    Sub CreateTable(t As List(Of Tok), f As Frame)
        Dim i = 2, name = NameAt(t, i), temp = name.StartsWith("#"), c = NewCtx(f), cat As New List(Of String())
        If t(0).W("ALTER") Then
            If Not t(i).W("ADD") Then RunSql(t, f) : Return
            Exec("ALTER TABLE " & QuoteName(name) & " " & String.Join(", ", Split(t, i + 1, t.Count).Select(Function(r) "ADD " & ColDef(t, r(0), r(1), c, cat))), c)
        Else
            Dim defs = Split(t, i + 1, MatchingParen(t, i, t.Count)).Select(Function(r) ColDef(t, r(0), r(1), c, cat)).ToList()
            Exec("CREATE " & If(temp, "TEMP ", "") & "TABLE " & QuoteName(name) & " (" & String.Join(", ", defs) & ")", c)
            If temp AndAlso f.InProc Then f.Temps.Add(name)
        End If
        If Not temp Then Catalog.Add(name, cat, Pg)
    End Sub

    Function ColDef(t As List(Of Tok), s As Integer, e As Integer, c As Ctx, cat As List(Of String())) As String
        If t(s).W("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX") Then
            Dim k = t.GetRange(s, e - s).Where(Function(z) Not z.W("ASC", "DESC")).ToList()
            Return ToPgSql(k, 0, k.Count, c)
        End If
        Dim ty As String = Nothing, j = ParseType(t, s + 1, ty), x = "", rest As New List(Of Tok)
        While j < e
            If t(j).W("IDENTITY") Then
                Dim sd = "1", inc = "1"
                If j + 1 < e AndAlso t(j + 1).Text = "(" Then
                    Dim cl = MatchingParen(t, j + 1, e), ar = Split(t, j + 2, cl)
                    sd = ToPgSql(t, ar(0)(0), ar(0)(1), c) : inc = ToPgSql(t, ar(1)(0), ar(1)(1), c) : j = cl
                End If
                x = " GENERATED BY DEFAULT AS IDENTITY (START WITH " & sd & " INCREMENT BY " & inc & ")"
            ElseIf Not t(j).W("ROWGUIDCOL", "ASC", "DESC") Then
                rest.Add(t(j))
            End If
            j += 1
        End While
        cat.Add({t(s).Text, ty})
        Return QuoteName(t(s).Text) & " " & PgType(ty) & x & " " & ToPgSql(rest, 0, rest.Count, c)
    End Function

    ' CREATE VIEW; its columns' declared types come from the table columns they select.
    Sub CreateView(t As List(Of Tok), f As Frame, alter As Boolean)
        Dim i = 2, name = NameAt(t, i), c = NewCtx(f)
        While Not t(i).W("AS") : i += 1 : End While
        Exec(If(alter, "CREATE OR REPLACE VIEW ", "CREATE VIEW ") & QuoteName(name) & " AS " & ToPgSql(t, i + 1, t.Count, c), c)
        Dim al As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase), cat As New List(Of String())
        For j = i + 3 To t.Count - 1
            If t(j - 1).W("AS") AndAlso (t(j - 2).Kind = "w"c OrElse t(j - 2).Kind = "q"c) Then al(t(j).Text) = {t(j).Text, t(j - 2).Text}
        Next
        Using cmd As New NpgsqlCommand("SELECT attname FROM pg_attribute WHERE attrelid = $1::regclass AND attnum > 0 ORDER BY attnum", Pg)
            cmd.Parameters.Add(New NpgsqlParameter With {.Value = QuoteName(name)})
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim col = r.GetString(0), a As String() = Nothing, hasAlias = al.TryGetValue(col, a)
                    For Each k In t
                        Dim d = Catalog.Find(k.Text, If(hasAlias, a(1), col))
                        If d IsNot Nothing Then cat.Add({If(hasAlias, a(0), d(0)), d(1)}) : Exit For
                    Next
                End While
            End Using
        End Using
        Catalog.Add(name, cat, Pg)
    End Sub

    ' CREATE FUNCTION name (@a type, ...) RETURNS type AS BEGIN RETURN expr END -> a PostgreSQL SQL function.
    Sub CreateFunction(t As List(Of Tok))
        Dim i = 2, name = NameAt(t, i), cl = MatchingParen(t, i, t.Count), c As New Ctx With {.Args = New List(Of String)}, tys As New List(Of String)
        For Each r In Split(t, i + 1, cl)
            Dim ty As String = Nothing
            ParseType(t, If(t(r(0) + 1).W("AS"), r(0) + 2, r(0) + 1), ty)
            c.Args.Add(t(r(0)).Text.ToLowerInvariant())
            tys.Add(If(Cls(ty) = "str", "text", PgType(ty)))
        Next
        i = cl + 1
        If Not t(i).W("RETURNS") Then Throw New TsqlError("Incorrect syntax near '" & t(i).Text & "' in function " & name & ".")
        Dim rt As String = Nothing
        i = ParseType(t, i + 1, rt)
        While i < t.Count AndAlso Not t(i).W("AS") : i += 1 : End While
        i += 1
        If i < t.Count AndAlso t(i).W("BEGIN") Then i += 1
        If i >= t.Count OrElse Not t(i).W("RETURN") OrElse rt = "table" Then Throw New TsqlError("Function " & name & ": the stand-in supports only scalar functions of the form BEGIN RETURN expr END.")
        Dim e = t.Count
        If t(e - 1).W("END") Then e -= 1
        While e > i AndAlso t(e - 1).Text = ";" : e -= 1 : End While
        Exec("CREATE OR REPLACE FUNCTION " & QuoteName(name) & "(" & String.Join(", ", tys) & ") RETURNS " & PgType(rt) &
             " LANGUAGE sql STABLE AS $tsql$ SELECT " & CastTo("(" & ToPgSql(t, i + 1, e, c) & ")", rt) & " $tsql$", c)
    End Sub

    Sub Drop(t As List(Of Tok), f As Frame)
        Dim name = t(t.Count - 1).Text
        If t(1).W("PROC", "PROCEDURE") Then
            Procs.Remove(name, Pg)
        ElseIf t(1).W("FUNCTION") Then
            Exec("DROP FUNCTION IF EXISTS " & QuoteName(name), New Ctx())
        Else
            RunSql(t, f)
            If t(1).W("TABLE", "VIEW") Then Catalog.Remove(name, Pg)
        End If
    End Sub
End Class
