' SQL Server stand-in: the T-SQL tokenizer and the translation of T-SQL statement text into
' PostgreSQL SQL (names, TOP, T-SQL functions and dates, types, variables as parameters or literals).
Imports System.Globalization
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Tokenizes T-SQL text and rewrites the tokens of each statement or expression into PostgreSQL
''' SQL, turning variables into positional parameters or quoted literals. Where this rewriting stops
''' short of SQL Server, the comments below say so.
''' </summary>
Friend Class Tok
    Public Kind As Char   ' w word, q [quoted] name, v @variable, n number, x 0xhex, s 'string', o operator
    Public Text As String, Up As String, Pos As Integer
    Sub New(k As Char, s As String, Optional p As Integer = 0)
        Kind = k : Text = s : Up = s.ToUpperInvariant() : Pos = p
    End Sub
    Function W(ParamArray words As String()) As Boolean
        Return Kind = "w"c AndAlso Array.IndexOf(words, Up) >= 0
    End Function
End Class

Friend Class TsqlError
    Inherits Exception
    Sub New(m As String)
        MyBase.New(m)
    End Sub
End Class

' What a translation needs: the variables in scope, and the PostgreSQL parameters it produced.
Friend Class Ctx
    Public Vars As Dictionary(Of String, TVar)
    Public Args As List(Of String)               ' a function body: @arg -> $n
    Public Prms As New List(Of NpgsqlParameter)
    Public Names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public RowCount As Long
End Class

Friend Module Tr
    Friend ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Friend ReadOnly Us As New CultureInfo("en-US")

    Function Tokenize(s As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = s.Length
        Dim at = Function(j As Integer) If(j < n, s(j), ChrW(0))
        While i < n
            Dim c = s(i), st = i
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso at(i + 1) = "-"c Then
                While i < n AndAlso s(i) <> vbLf(0) : i += 1 : End While
            ElseIf c = "/"c AndAlso at(i + 1) = "*"c Then
                Dim d = 0
                Do
                    If String.CompareOrdinal(s, i, "/*", 0, 2) = 0 Then
                        d += 1 : i += 2
                    ElseIf String.CompareOrdinal(s, i, "*/", 0, 2) = 0 Then
                        d -= 1 : i += 2
                    Else
                        i += 1
                    End If
                Loop While d > 0 AndAlso i < n
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso at(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder() : i += 1
                Do
                    If i >= n Then Throw New TsqlError("Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                    If s(i) = "'"c Then
                        If at(i + 1) = "'"c Then sb.Append("'"c) : i += 2 Else i += 1 : Exit Do
                    Else
                        sb.Append(s(i)) : i += 1
                    End If
                Loop
                r.Add(New Tok("s"c, sb.ToString(), st))
            ElseIf c = "["c OrElse c = """"c Then
                Dim e = If(c = "["c, "]"c, """"c), sb As New StringBuilder() : i += 1
                While i < n AndAlso Not (s(i) = e AndAlso at(i + 1) <> e)
                    If s(i) = e Then i += 1
                    sb.Append(s(i)) : i += 1
                End While
                i += 1
                r.Add(New Tok("q"c, sb.ToString(), st))
            ElseIf c = "0"c AndAlso (at(i + 1) = "x"c OrElse at(i + 1) = "X"c) Then
                i += 2
                While i < n AndAlso Uri.IsHexDigit(s(i)) : i += 1 : End While
                r.Add(New Tok("x"c, s.Substring(st + 2, i - st - 2), st))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(at(i + 1))) Then
                While i < n AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                If (at(i) = "e"c OrElse at(i) = "E"c) AndAlso (Char.IsDigit(at(i + 1)) OrElse ((at(i + 1) = "-"c OrElse at(i + 1) = "+"c) AndAlso Char.IsDigit(at(i + 2)))) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(s(i)) : i += 1 : End While
                End If
                r.Add(New Tok("n"c, s.Substring(st, i - st), st))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "@"c Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c OrElse s(i) = "#"c OrElse s(i) = "@"c OrElse s(i) = "$"c) : i += 1 : End While
                r.Add(New Tok(If(c = "@"c, "v"c, "w"c), s.Substring(st, i - st), st))
            Else
                Dim two = If(i + 1 < n, s.Substring(i, 2), "")
                Select Case two
                    Case "<>", ">=", "<=", "+=", "-=", "*=", "/=" : r.Add(New Tok("o"c, two, st)) : i += 2
                    Case "!=" : r.Add(New Tok("o"c, "<>", st)) : i += 2
                    Case "!<" : r.Add(New Tok("o"c, ">=", st)) : i += 2
                    Case "!>" : r.Add(New Tok("o"c, "<=", st)) : i += 2
                    Case Else : r.Add(New Tok("o"c, c.ToString(), st)) : i += 1
                End Select
            End If
        End While
        Return r
    End Function

    ' Index of the ")" matching the "(" at i.
    Function MatchingParen(t As List(Of Tok), i As Integer, b As Integer) As Integer
        Dim d = 0
        For j = i To b - 1
            If t(j).Kind = "o"c Then
                If t(j).Text = "(" Then d += 1
                If t(j).Text = ")" Then d -= 1 : If d = 0 Then Return j
            End If
        Next
        Throw New TsqlError("Incorrect syntax near '('.")
    End Function

    ' Ranges [start, end) of the comma-separated items in t(a..b-1).
    Function Split(t As List(Of Tok), a As Integer, b As Integer) As List(Of Integer())
        Dim r As New List(Of Integer()), d = 0, st = a
        For j = a To b - 1
            If t(j).Kind = "o"c Then
                If t(j).Text = "(" Then d += 1
                If t(j).Text = ")" Then d -= 1
                If t(j).Text = "," AndAlso d = 0 Then r.Add({st, j}) : st = j + 1
            End If
        Next
        If b > st OrElse r.Count > 0 Then r.Add({st, b})
        Return r
    End Function

    ' Reads a T-SQL type name at i ("nvarchar(50)", "decimal(10,2)", "int"); returns the next index.
    Function ParseType(t As List(Of Tok), i As Integer, ByRef ty As String) As Integer
        If i >= t.Count Then Throw New TsqlError("A type name is missing.")
        ty = t(i).Text.ToLowerInvariant() : i += 1
        If i < t.Count AndAlso t(i).Text = "(" AndAlso t(i).Kind = "o"c Then
            Dim cl = MatchingParen(t, i, t.Count)
            ty &= "(" & String.Join("", t.GetRange(i + 1, cl - i - 1).Select(Function(k) k.Text.ToLowerInvariant())) & ")"
            i = cl + 1
        End If
        If ty = "double" AndAlso i < t.Count AndAlso t(i).W("PRECISION") Then ty = "float" : i += 1
        Return i
    End Function

    ' The class of a T-SQL type: int bigint smallint tinyint bit float real decimal datetime date guid bin str.
    Function Cls(t As String) As String
        Dim n = t.ToLowerInvariant(), p = n.IndexOf("("c)
        If p >= 0 Then n = n.Substring(0, p)
        n = n.Trim()
        Select Case n
            Case "int", "integer" : Return "int"
            Case "bigint", "smallint", "tinyint", "bit", "float", "real", "date" : Return n
            Case "decimal", "numeric", "money", "smallmoney" : Return "decimal"
            ' A datetimeoffset falls into the datetime class, so its offset is not kept. SQL
            ' Server keeps the offset.
            Case "datetime", "smalldatetime", "datetime2", "datetimeoffset" : Return "datetime"
            Case "uniqueidentifier" : Return "guid"
            Case "binary", "varbinary", "image", "timestamp", "rowversion" : Return "bin"
            ' Any unknown type name falls into the string class here. SQL Server rejects a data
            ' type it cannot find.
            Case Else : Return "str"
        End Select
    End Function

    Function Scale(t As String) As Integer
        Dim n = t.ToLowerInvariant()
        If n.StartsWith("money") OrElse n.StartsWith("smallmoney") Then Return 4
        Dim p = n.IndexOf(","c)
        If Cls(n) = "decimal" AndAlso p > 0 Then Return CInt(n.Substring(p + 1).TrimEnd(")"c))
        Return 0
    End Function

    Function PgType(t As String) As String
        Dim p = t.IndexOf("("c), n = If(p >= 0, t.Substring(0, p), t).Trim().ToLowerInvariant()
        Select Case Cls(t)
            Case "int" : Return "integer"
            Case "bigint" : Return "bigint"
            ' tinyint and bit both become smallint. So a tinyint accepts -5 or 300, which SQL
            ' Server's 0 to 255 range rejects, and a bit stores 5 as 5, where SQL Server stores 1.
            Case "smallint", "tinyint", "bit" : Return "smallint"
            Case "float" : Return "double precision"
            Case "real" : Return "real"
            Case "date" : Return "date"
            Case "datetime" : Return "timestamp"
            Case "guid" : Return "uuid"
            Case "bin" : Return "bytea"
            Case "decimal"
                If n = "money" Then Return "numeric(19,4)"
                If n = "smallmoney" Then Return "numeric(10,4)"
                Return If(p >= 0, "numeric" & t.Substring(p), "numeric(18,0)")
            Case Else : Return "citext"
        End Select
    End Function

    Function NpgType(t As String) As NpgsqlDbType
        Select Case Cls(t)
            Case "int" : Return NpgsqlDbType.Integer
            Case "bigint" : Return NpgsqlDbType.Bigint
            Case "smallint", "tinyint", "bit" : Return NpgsqlDbType.Smallint
            Case "float" : Return NpgsqlDbType.Double
            Case "real" : Return NpgsqlDbType.Real
            Case "decimal" : Return NpgsqlDbType.Numeric
            Case "date" : Return NpgsqlDbType.Date
            Case "datetime" : Return NpgsqlDbType.Timestamp
            Case "guid" : Return NpgsqlDbType.Uuid
            Case "bin" : Return NpgsqlDbType.Bytea
            Case Else : Return NpgsqlDbType.Text
        End Select
    End Function

    ' Converts a value to the .NET type that holds a T-SQL type (bit, tinyint and smallint as Short).
    Function ToNet(t As String, v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        If TypeOf v Is String AndAlso CStr(v).Trim() = "" Then   ' as SQL Server converts ''
            If "int bigint smallint tinyint bit".Contains(Cls(t)) Then v = 0
            If Cls(t) = "datetime" Then v = New Date(1900, 1, 1)
        End If
        Select Case Cls(t)
            Case "int" : Return Convert.ToInt32(v, Inv)
            Case "bigint" : Return Convert.ToInt64(v, Inv)
            Case "smallint", "tinyint" : Return Convert.ToInt16(v, Inv)
            Case "bit"
                If TypeOf v Is String Then
                    Dim s = CStr(v).Trim().ToLowerInvariant()
                    ' Any other string, such as 'abc', gives 0 here. SQL Server raises a
                    ' conversion error for it.
                    Return CShort(If(s = "1" OrElse s = "true", 1, 0))
                End If
                Return CShort(If(Convert.ToDecimal(v, Inv) <> 0, 1, 0))
            Case "float" : Return Convert.ToDouble(v, Inv)
            Case "real" : Return Convert.ToSingle(v, Inv)
            Case "decimal" : Return Convert.ToDecimal(v, Inv)
            Case "datetime", "date"
                If TypeOf v Is DateOnly Then Return CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                Return If(TypeOf v Is String, Date.Parse(CStr(v), Us), Convert.ToDateTime(v, Inv))
            Case "guid" : Return If(TypeOf v Is Guid, v, Guid.Parse(CStr(v)))
            Case "bin" : Return CType(v, Byte())
            Case Else
                If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
                If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
                Return Convert.ToString(v, Inv)
        End Select
    End Function

    Function Lit(v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return "NULL"
        ' NUL characters are dropped from the literal. SQL Server keeps them inside strings.
        Return "'" & Convert.ToString(v, Inv).Replace("'", "''").Replace(ChrW(0), "") & "'"
    End Function

    ' A created name: PostgreSQL folds unquoted names to lower case, so created names are lower case.
    Function QuoteName(name As String) As String
        Return """" & name.ToLowerInvariant().Replace("""", """""") & """"
    End Function

    Function Part(s As String) As String
        Select Case s.ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "year"
            Case "quarter", "qq", "q" : Return "quarter"
            Case "month", "mm", "m" : Return "month"
            Case "dayofyear", "dy", "y" : Return "dayofyear"
            Case "week", "wk", "ww" : Return "week"
            Case "weekday", "dw", "w" : Return "weekday"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
            Case "millisecond", "ms" : Return "ms"
            ' An unrecognised datepart name silently becomes day. SQL Server raises an error for
            ' it.
            Case Else : Return "day"
        End Select
    End Function

    Sub Emit(o As StringBuilder, s As String)
        If o.Length > 0 AndAlso s <> "." AndAlso s <> "," AndAlso s <> ")" Then
            Dim l = o(o.Length - 1)
            If l <> "."c AndAlso l <> "("c Then o.Append(" "c)
        End If
        o.Append(s)
    End Sub

    Function VarRef(name As String, c As Ctx) As String
        Select Case name.ToUpperInvariant()
            Case "@@IDENTITY" : Return "tsql_identity()"
            Case "@@ROWCOUNT" : Return c.RowCount.ToString(Inv)
            ' These always read 0 here, whatever errors, open transactions or cursor fetches came
            ' before. In SQL Server they track that state.
            Case "@@ERROR", "@@TRANCOUNT", "@@FETCH_STATUS" : Return "0"
            Case "@@VERSION" : Return "'Microsoft SQL Server stand-in on PostgreSQL'"
        End Select
        If c.Args IsNot Nothing AndAlso c.Args.Contains(name.ToLowerInvariant()) Then Return "$" & (c.Args.IndexOf(name.ToLowerInvariant()) + 1)
        Dim v As TVar = Nothing
        If c.Vars Is Nothing OrElse Not c.Vars.TryGetValue(name, v) Then Throw New TsqlError("Must declare the scalar variable """ & name & """.")
        If Cls(v.Type) = "str" Then Return Lit(v.Value)
        If Not c.Names.ContainsKey(name) Then
            c.Prms.Add(New NpgsqlParameter() With {.NpgsqlDbType = NpgType(v.Type), .Value = v.Value})
            c.Names(name) = "$" & c.Prms.Count
        End If
        Return c.Names(name)
    End Function

    Function CastTo(e As String, ty As String) As String
        If Cls(ty) = "str" Then
            Dim p = ty.IndexOf("("c)
            If p > 0 AndAlso Not ty.Contains("max") Then Return "CAST(CAST(" & e & " AS varchar" & ty.Substring(p) & ") AS citext)"
            Return "CAST(" & e & " AS citext)"
        End If
        Return "CAST(" & e & " AS " & PgType(ty) & ")"
    End Function

    ' Translates tokens t(a..b-1) of one T-SQL statement or expression into PostgreSQL SQL.
    Function ToPgSql(t As List(Of Tok), a As Integer, b As Integer, c As Ctx) As String
        Dim o As New StringBuilder(), lims As New List(Of KeyValuePair(Of Integer, String)), depth = 0, i = a
        While i < b
            Dim k = t(i), nx = If(i + 1 < b, t(i + 1), New Tok("o"c, ""))
            If (k.Kind = "w"c OrElse k.Kind = "q"c) AndAlso k.Up = "DBO" AndAlso nx.Text = "." Then i += 2 : Continue While
            Select Case k.Kind
                Case "s"c : Emit(o, If(i > a AndAlso t(i - 1).W("AS"), """" & k.Text.Replace("""", """""") & """", Lit(k.Text)))
                Case "n"c : Emit(o, k.Text)
                Case "x"c : Emit(o, "'\x" & k.Text & "'::bytea")
                Case "v"c : Emit(o, VarRef(k.Text, c))
                Case "q"c : Emit(o, QuoteName(k.Text))
                Case "o"c
                    If k.Text = "(" AndAlso nx.W("NOLOCK") AndAlso i + 2 < b AndAlso t(i + 2).Text = ")" Then i += 3 : Continue While
                    If k.Text = "(" Then depth += 1
                    If k.Text = ")" Then
                        If lims.Count > 0 AndAlso lims(lims.Count - 1).Key = depth Then Emit(o, "LIMIT " & lims(lims.Count - 1).Value) : lims.RemoveAt(lims.Count - 1)
                        depth -= 1
                    End If
                    Emit(o, k.Text)
                Case Else
                    If nx.Text = "(" AndAlso nx.Kind = "o"c AndAlso TranslateCall(t, i, b, c, o) Then Continue While
                    Select Case k.Up
                        Case "SELECT"
                            Emit(o, "SELECT") : i += 1
                            If i < b AndAlso t(i).W("DISTINCT", "ALL") Then Emit(o, t(i).Up) : i += 1
                            If i < b AndAlso t(i).W("TOP") Then
                                Dim lm As String
                                If t(i + 1).Text = "(" Then
                                    Dim cl = MatchingParen(t, i + 1, b)
                                    lm = "(" & ToPgSql(t, i + 2, cl, c) & ")" : i = cl + 1
                                Else
                                    lm = ToPgSql(t, i + 1, i + 2, c) : i += 2
                                End If
                                Dim pc = i < b AndAlso t(i).W("PERCENT")
                                If pc AndAlso lm <> "100" Then Throw New TsqlError("TOP n PERCENT is not supported by the stand-in.")
                                If pc Then i += 1
                                ' WITH TIES is consumed and dropped, so only the first n rows come
                                ' back. SQL Server also returns the rows that tie with the last
                                ' one.
                                If i + 1 < b AndAlso t(i).W("WITH") AndAlso t(i + 1).W("TIES") Then i += 2
                                If Not pc Then lims.Add(New KeyValuePair(Of Integer, String)(depth, lm))
                            End If
                            Continue While
                        Case "INSERT" : Emit(o, "INSERT") : If Not nx.W("INTO") Then Emit(o, "INTO")
                        Case "DELETE" : Emit(o, "DELETE") : If Not nx.W("FROM") AndAlso Not (i > a AndAlso t(i - 1).W("ON")) Then Emit(o, "FROM")
                        Case "INTO" : Emit(o, If(nx.Text.StartsWith("#") AndAlso t(a).W("SELECT"), "INTO TEMP", "INTO"))
                        Case "CLUSTERED", "NONCLUSTERED"
                        ' The collation name after COLLATE is skipped, so SQL Server's
                        ' per-expression collation has no effect here.
                        Case "COLLATE" : i += 1
                        Case "TEXTIMAGE_ON" : i += 1
                        Case "CURRENT_TIMESTAMP" : Emit(o, "LOCALTIMESTAMP")
                        Case "ON"
                            If nx.Up = "PRIMARY" AndAlso Not (i + 2 < b AndAlso t(i + 2).W("KEY")) Then i += 1 Else Emit(o, "ON")
                        Case "WITH"
                            ' Table and index hints inside WITH (...) are skipped entirely, so
                            ' their locking and storage effects do not happen here.
                            If nx.Text = "(" AndAlso i + 2 < b AndAlso t(i + 2).W("NOLOCK", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READPAST", "TABLOCK", "TABLOCKX", "NOWAIT", "PAD_INDEX", "FILLFACTOR", "IGNORE_DUP_KEY", "STATISTICS_NORECOMPUTE", "ALLOW_ROW_LOCKS", "ALLOW_PAGE_LOCKS") Then
                                i = MatchingParen(t, i + 1, b)
                            Else
                                Emit(o, "WITH")
                            End If
                        Case Else : Emit(o, If(k.Text.StartsWith("#"), QuoteName(k.Text), k.Text))
                    End Select
            End Select
            i += 1
        End While
        If lims.Count > 0 Then Emit(o, "LIMIT " & lims(0).Value)
        Return o.ToString()
    End Function

    ' T-SQL functions that PostgreSQL spells or behaves differently; False leaves the call as written.
    Function TranslateCall(t As List(Of Tok), ByRef i As Integer, b As Integer, c As Ctx, o As StringBuilder) As Boolean
        Dim u = t(i).Up, cl = MatchingParen(t, i + 1, b), ar = Split(t, i + 2, cl)
        Dim A = Function(n As Integer) If(n < ar.Count, ToPgSql(t, ar(n)(0), ar(n)(1), c), "NULL")
        Dim P = Function() "'" & Part(t(ar(0)(0)).Text) & "'"
        Dim r As String
        Select Case u
            Case "ISNULL" : r = "coalesce(" & A(0) & ", " & A(1) & ")"
            Case "GETDATE", "SYSDATETIME" : r = "LOCALTIMESTAMP"
            Case "GETUTCDATE" : r = "(now() AT TIME ZONE 'UTC')"
            Case "NEWID" : r = "gen_random_uuid()"
            Case "SCOPE_IDENTITY" : r = "tsql_identity()"
            Case "LEN" : r = "length(rtrim(CAST(" & A(0) & " AS text)))"
            Case "DATALENGTH" : r = "octet_length(" & A(0) & ")"
            ' CHARINDEX's optional third argument, the start position, is ignored here, unlike SQL
            ' Server.
            Case "CHARINDEX" : r = "strpos(CAST(" & A(1) & " AS text), CAST(" & A(0) & " AS text))"
            Case "CHAR", "NCHAR" : r = "chr(" & A(0) & ")"
            Case "REPLICATE" : r = "repeat(" & A(0) & ", " & A(1) & ")"
            Case "SPACE" : r = "repeat(' ', " & A(0) & ")"
            ' ROUND's optional third argument is ignored. In SQL Server a nonzero third argument
            ' truncates instead of rounding.
            Case "ROUND" : r = "round(CAST(" & A(0) & " AS numeric), " & A(1) & ")"
            Case "IIF" : r = "(CASE WHEN " & A(0) & " THEN " & A(1) & " ELSE " & A(2) & " END)"
            Case "COUNT" : r = "CAST(count(" & ToPgSql(t, i + 2, cl, c) & ") AS integer)"
            Case "DATEDIFF" : r = "tsql_datediff(" & P() & ", CAST(" & A(1) & " AS timestamp), CAST(" & A(2) & " AS timestamp))"
            Case "DATEADD" : r = "tsql_dateadd(" & P() & ", CAST(" & A(1) & " AS integer), CAST(" & A(2) & " AS timestamp))"
            Case "DATEPART" : r = "tsql_datepart(" & P() & ", CAST(" & A(1) & " AS timestamp))"
            Case "YEAR", "MONTH", "DAY" : r = "tsql_datepart('" & u.ToLowerInvariant() & "', CAST(" & A(0) & " AS timestamp))"
            Case "CAST"
                Dim j = i + 2, d = 0
                While j < cl AndAlso Not (d = 0 AndAlso t(j).W("AS"))
                    If t(j).Text = "(" Then d += 1
                    If t(j).Text = ")" Then d -= 1
                    j += 1
                End While
                Dim ty As String = Nothing
                ParseType(t, j + 1, ty)
                r = CastTo(ToPgSql(t, i + 2, j, c), ty)
            Case "CONVERT"
                Dim ty As String = Nothing
                ParseType(t, ar(0)(0), ty)
                Dim style = If(ar.Count > 2, CInt(Val(A(2))), 0)
                Dim fmt = ""
                Select Case style
                    Case 100 : fmt = "Mon DD YYYY HH12:MIAM"
                    Case 101 : fmt = "MM/DD/YYYY"
                    Case 102 : fmt = "YYYY.MM.DD"
                    Case 103 : fmt = "DD/MM/YYYY"
                    Case 104 : fmt = "DD.MM.YYYY"
                    Case 105 : fmt = "DD-MM-YYYY"
                    Case 106 : fmt = "DD Mon YYYY"
                    Case 107 : fmt = "Mon DD, YYYY"
                    Case 108 : fmt = "HH24:MI:SS"
                    Case 110 : fmt = "MM-DD-YYYY"
                    Case 111 : fmt = "YYYY/MM/DD"
                    Case 112 : fmt = "YYYYMMDD"
                    Case 114 : fmt = "HH24:MI:SS:MS"
                    Case 120 : fmt = "YYYY-MM-DD HH24:MI:SS"
                    Case 121 : fmt = "YYYY-MM-DD HH24:MI:SS.MS"
                    Case 126 : fmt = "YYYY-MM-DD""T""HH24:MI:SS.MS"
                End Select
                ' Styles not listed, including 0, fall back to a plain cast. Their text therefore
                ' differs from SQL Server's formatting for those styles.
                If fmt <> "" AndAlso Cls(ty) = "str" Then
                    r = CastTo("to_char(CAST(" & A(1) & " AS timestamp), '" & fmt & "')", ty)
                Else
                    r = CastTo(A(1), ty)
                End If
            Case Else : Return False
        End Select
        Emit(o, r)
        i = cl + 1
        Return True
    End Function
End Module
