' Stand-in for DAO (Microsoft.Office.Interop.Access.Dao), doing the database work on SQLite:
' turns the Access SQL the connector and its database use into SQLite SQL, and supplies the
' Access functions SQLite lacks (First, Access LIKE patterns).
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Class SqlToken
    ' Kind: s string literal, i [bracketed name], w word, n number or bound parameter, p punctuation.
    Public ReadOnly Kind As Char
    Public ReadOnly Text As String

    Public Sub New(ByVal kind As Char, ByVal text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub

    Public Function IsWord(ParamArray words() As String) As Boolean
        If Kind <> "w"c Then Return False
        For Each w As String In words
            If String.Equals(w, Text, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = "w"c OrElse Kind = "i"c
        End Get
    End Property
End Class

' A translated statement. RowidSql is the same SELECT with the rowid of its single table first,
' used to write edits back; Items holds the first word of each select item.
Friend Class SqlPlan
    Public Sql As String
    Public RowidSql As String
    Public BaseTable As String
    Public Items As New List(Of String)
End Class

Friend Module AccessSql
    Private s_Registered As Boolean

    Friend Sub RegisterFunctions()
        If s_Registered Then Return
        SqliteFunction.RegisterFunction(GetType(FirstAggregate))
        SqliteFunction.RegisterFunction(GetType(AccessLike))
        s_Registered = True
    End Sub

    Friend Function Tokenize(ByVal sql As String) As List(Of SqlToken)
        Dim t As New List(Of SqlToken)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "'"c OrElse c = """"c Then
                ' Both quote kinds are string literals in Access; SQLite gets single quotes.
                Dim sb As New StringBuilder
                Dim j As Integer = i + 1
                Do
                    If j >= sql.Length Then Throw Fail(3075, "Syntax error (missing operator) in query expression '" & sql & "'.")
                    If sql(j) = c Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = c Then
                            sb.Append(c)
                            j += 2
                            Continue Do
                        End If
                        Exit Do
                    End If
                    sb.Append(sql(j))
                    j += 1
                Loop
                t.Add(New SqlToken("s"c, "'" & sb.ToString().Replace("'", "''") & "'"))
                i = j + 1
            ElseIf c = "["c Then
                Dim j As Integer = sql.IndexOf("]"c, i)
                If j < 0 Then Throw Fail(3075, "Syntax error in query expression '" & sql & "'.")
                t.Add(New SqlToken("i"c, sql.Substring(i, j - i + 1)))
                i = j + 1
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "$"c Then
                Dim j As Integer = i
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "$"c)
                    j += 1
                End While
                t.Add(New SqlToken("w"c, sql.Substring(i, j - i)))
                i = j
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < sql.Length AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim m As Match = Regex.Match(sql.Substring(i), "^[0-9]*\.?[0-9]*([eE][+-]?[0-9]+)?")
                t.Add(New SqlToken("n"c, m.Value))
                i += m.Length
            Else
                Dim two As String = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
                If two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" OrElse two = "||" OrElse two = "==" Then
                    t.Add(New SqlToken("p"c, two))
                    i += 2
                Else
                    t.Add(New SqlToken("p"c, c.ToString()))
                    i += 1
                End If
            End If
        End While
        Return t
    End Function

    Friend Function JoinTokens(ByVal t As IEnumerable(Of SqlToken)) As String
        Dim sb As New StringBuilder
        Dim prev As SqlToken = Nothing
        For Each k As SqlToken In t
            If prev IsNot Nothing AndAlso prev.Text <> "." AndAlso prev.Text <> "(" AndAlso k.Text <> "." AndAlso
               k.Text <> "," AndAlso k.Text <> ")" AndAlso Not (k.Text = "(" AndAlso prev.Kind = "w"c) Then
                sb.Append(" "c)
            End If
            sb.Append(k.Text)
            prev = k
        Next
        Return sb.ToString()
    End Function

    ' Index of the first of words at parenthesis depth 0, searching from start; -1 if none.
    Private Function TopIndex(ByVal t As List(Of SqlToken), ByVal start As Integer, ParamArray words() As String) As Integer
        Dim depth As Integer = 0
        For i As Integer = start To t.Count - 1
            If t(i).Text = "(" Then
                depth += 1
            ElseIf t(i).Text = ")" Then
                depth -= 1
            ElseIf depth = 0 AndAlso t(i).IsWord(words) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ' The rewrites every statement and criteria expression gets. params lists the parameter names
    ' (declared ones first); a name among them, unqualified, becomes @p<index>. With known given,
    ' a [bracketed] name that is no table, column or alias becomes a new parameter, as in Access.
    Private Function Rewrite(ByVal t As List(Of SqlToken), ByVal params As List(Of String), ByVal known As ICollection(Of String)) As List(Of SqlToken)
        Dim aliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To t.Count - 2
            If t(i).IsWord("AS") Then aliases.Add(Bare(t(i + 1).Text))
            ' "[T] [a]" or "T [a]": a table alias without AS
            If t(i + 1).Kind = "i"c AndAlso (t(i).Kind = "i"c OrElse (t(i).Kind = "w"c AndAlso known IsNot Nothing AndAlso known.Contains(t(i).Text))) Then
                aliases.Add(Bare(t(i + 1).Text))
            End If
        Next
        Dim o As New List(Of SqlToken)
        Dim n As Integer = 0
        While n < t.Count
            Dim k As SqlToken = t(n)
            Dim nxt As SqlToken = If(n + 1 < t.Count, t(n + 1), Nothing)
            Dim prev As SqlToken = If(o.Count > 0, o(o.Count - 1), Nothing)
            Dim qualified As Boolean = (prev IsNot Nothing AndAlso prev.Text = ".") OrElse
                                       (nxt IsNot Nothing AndAlso (nxt.Text = "." OrElse nxt.Text = "!"))
            Dim p As Integer = -1
            If k.IsName AndAlso Not qualified AndAlso Not (nxt IsNot Nothing AndAlso nxt.Text = "(") AndAlso
               Not (prev IsNot Nothing AndAlso prev.IsWord("AS")) Then
                Dim name As String = Bare(k.Text)
                p = params.FindIndex(Function(x) String.Equals(Bare(x), name, StringComparison.OrdinalIgnoreCase))
                If p < 0 AndAlso k.Kind = "i"c AndAlso known IsNot Nothing AndAlso Not known.Contains(name) AndAlso Not aliases.Contains(name) Then
                    params.Add(k.Text)
                    p = params.Count - 1
                End If
            End If
            If p >= 0 Then
                ' A bound text value compares without case, as text does in Jet.
                o.Add(New SqlToken("n"c, "(@p" & p & " COLLATE NOCASE)"))
            ElseIf k.IsWord("TRUE") AndAlso Not qualified Then
                o.Add(New SqlToken("n"c, "-1"))
            ElseIf k.IsWord("FALSE") AndAlso Not qualified Then
                o.Add(New SqlToken("n"c, "0"))
            ElseIf k.IsWord("DISTINCTROW") Then
                ' dropped
            ElseIf k.IsWord("WITH") AndAlso nxt IsNot Nothing AndAlso nxt.IsWord("OWNERACCESS") Then
                n += 2 ' WITH OWNERACCESS OPTION
            ElseIf k.Kind = "p"c AndAlso k.Text = "!" Then
                o.Add(New SqlToken("p"c, "."))
            Else
                o.Add(k)
            End If
            n += 1
        End While
        While o.Count > 0 AndAlso o(o.Count - 1).Text = ";"
            o.RemoveAt(o.Count - 1)
        End While
        ' A WHERE without a condition ("Where Group By") is dropped.
        For i As Integer = o.Count - 1 To 0 Step -1
            If o(i).IsWord("WHERE") AndAlso (i = o.Count - 1 OrElse o(i + 1).IsWord("GROUP", "ORDER", "HAVING") OrElse o(i + 1).Text = ")") Then
                o.RemoveAt(i)
            End If
        Next
        Return o
    End Function

    ' A criteria expression (FindFirst/FindNext) in SQLite form.
    Friend Function Expression(ByVal criteria As String) As String
        Return JoinTokens(Rewrite(Tokenize(criteria), New List(Of String), Nothing))
    End Function

    ' Translates one Access SQL statement. A PARAMETERS clause is parsed into params and stripped.
    Friend Function Translate(ByVal sql As String, ByVal params As List(Of String), ByVal known As ICollection(Of String)) As SqlPlan
        Dim t As List(Of SqlToken) = Tokenize(sql)
        If t.Count > 0 AndAlso t(0).IsWord("PARAMETERS") Then
            Dim depth As Integer = 0
            Dim expectName As Boolean = True
            Dim j As Integer = 1
            While j < t.Count AndAlso Not (depth = 0 AndAlso t(j).Text = ";")
                If t(j).Text = "(" Then depth += 1
                If t(j).Text = ")" Then depth -= 1
                If expectName Then
                    params.Add(t(j).Text) ' the name as declared, brackets kept
                    expectName = False
                ElseIf depth = 0 AndAlso t(j).Text = "," Then
                    expectName = True
                End If
                j += 1
            End While
            t.RemoveRange(0, Math.Min(j + 1, t.Count))
        End If
        Dim o As List(Of SqlToken) = Rewrite(t, params, known)
        Dim plan As New SqlPlan With {.Sql = JoinTokens(o)}
        If o.Count = 0 Then Return plan
        If o(0).IsWord("DELETE") Then
            plan.Sql = FixDelete(o)
        ElseIf o(0).IsWord("UPDATE") Then
            plan.Sql = FixUpdate(o)
        ElseIf o(0).IsWord("SELECT") Then
            AnalyseSelect(o, plan)
        End If
        Return plan
    End Function

    ' DELETE * FROM t / DELETE t.* FROM t ... ; with a join the rows go by rowid.
    Private Function FixDelete(ByVal o As List(Of SqlToken)) As String
        Dim f As Integer = TopIndex(o, 1, "FROM")
        If f < 0 Then Return JoinTokens(o)
        Dim target As List(Of SqlToken) = o.GetRange(1, f - 1)
        Dim rest As List(Of SqlToken) = o.GetRange(f + 1, o.Count - f - 1)
        If TopIndex(rest, 0, "JOIN") < 0 Then Return "DELETE FROM " & JoinTokens(rest)
        Dim table As String = If(target.Count > 0 AndAlso target(0).IsName, target(0).Text, rest(0).Text)
        Return "DELETE FROM " & table & " WHERE rowid IN (SELECT " & table & ".rowid FROM " & JoinTokens(rest) & ")"
    End Function

    ' UPDATE a INNER JOIN b ON c SET a.x = e WHERE w -> UPDATE a SET x = e FROM b WHERE (c) AND (w).
    Private Function FixUpdate(ByVal o As List(Of SqlToken)) As String
        Dim s As Integer = TopIndex(o, 1, "SET")
        If s < 0 Then Return JoinTokens(o)
        Dim w As Integer = TopIndex(o, s + 1, "WHERE")
        Dim tables As List(Of SqlToken) = o.GetRange(1, s - 1)
        Dim sets As List(Of SqlToken) = o.GetRange(s + 1, If(w < 0, o.Count, w) - s - 1)
        Dim where As String = If(w < 0, Nothing, JoinTokens(o.GetRange(w + 1, o.Count - w - 1)))
        ' SQLite names assigned columns without their table.
        Dim asg As New List(Of SqlToken)
        Dim depth As Integer = 0
        Dim start As Boolean = True
        Dim i As Integer = 0
        While i < sets.Count
            If start AndAlso i + 3 < sets.Count AndAlso sets(i + 1).Text = "." AndAlso sets(i + 3).Text = "=" Then i += 2
            Dim k As SqlToken = sets(i)
            If k.Text = "(" Then depth += 1
            If k.Text = ")" Then depth -= 1
            asg.Add(k)
            start = depth = 0 AndAlso k.Text = ","
            i += 1
        End While
        Dim j As Integer = TopIndex(tables, 0, "JOIN")
        Dim onAt As Integer = If(j < 0, -1, TopIndex(tables, j, "ON"))
        If onAt < 0 Then Return "UPDATE " & JoinTokens(tables) & " SET " & JoinTokens(asg) & If(where Is Nothing, "", " WHERE " & where)
        Dim first As Integer = TopIndex(tables, 0, "INNER", "LEFT", "RIGHT", "JOIN")
        Dim nextJoin As Integer = TopIndex(tables, onAt, "INNER", "LEFT", "RIGHT", "JOIN")
        If nextJoin < 0 Then nextJoin = tables.Count
        Return "UPDATE " & JoinTokens(tables.GetRange(0, first)) & " SET " & JoinTokens(asg) &
               " FROM " & JoinTokens(tables.GetRange(j + 1, onAt - j - 1)) & " " & JoinTokens(tables.GetRange(nextJoin, tables.Count - nextJoin)) &
               " WHERE (" & JoinTokens(tables.GetRange(onAt + 1, nextJoin - onAt - 1)) & ")" & If(where Is Nothing, "", " AND (" & where & ")")
    End Function

    ' Notes the select items and, for a SELECT on one table, the statement with its rowid.
    Private Sub AnalyseSelect(ByVal o As List(Of SqlToken), ByVal plan As SqlPlan)
        Dim f As Integer = TopIndex(o, 1, "FROM")
        Dim depth As Integer = 0
        Dim start As Boolean = True
        For i As Integer = 1 To If(f < 0, o.Count, f) - 1
            If o(i).IsWord("DISTINCT", "ALL") AndAlso i = 1 Then Continue For
            If start Then plan.Items.Add(o(i).Text.ToUpperInvariant())
            If o(i).Text = "(" Then depth += 1
            If o(i).Text = ")" Then depth -= 1
            start = depth = 0 AndAlso o(i).Text = ","
        Next
        ' A SELECT with a join, DISTINCT, GROUP, UNION, HAVING or an aggregate gets no RowidSql,
        ' so its recordset cannot write edits back. DAO can update many dynasets built on joins.
        If f < 0 OrElse TopIndex(o, 1, "DISTINCT", "GROUP", "UNION", "JOIN", "HAVING") >= 0 Then Return
        If plan.Items.Intersect({"COUNT", "SUM", "AVG", "MIN", "MAX", "FIRST"}).Any() Then Return
        Dim tb As Integer = f + 1
        If tb >= o.Count OrElse Not o(tb).IsName Then Return
        Dim aliasName As String = o(tb).Text
        Dim e As Integer = tb + 1
        If e < o.Count AndAlso o(e).IsWord("AS") Then e += 1
        If e < o.Count AndAlso o(e).IsName AndAlso Not o(e).IsWord("WHERE", "ORDER") Then
            aliasName = o(e).Text
            e += 1
        End If
        If e < o.Count AndAlso Not o(e).IsWord("WHERE", "ORDER") Then Return
        plan.BaseTable = Bare(o(tb).Text)
        plan.RowidSql = "SELECT " & aliasName & ".rowid AS [__rowid__], " & JoinTokens(o.GetRange(1, o.Count - 1))
    End Sub

    ' Access LIKE pattern (* ? # [..] [!..]) as a case-insensitive regular expression.
    Private ReadOnly s_Patterns As New Dictionary(Of String, Regex)

    Friend Function LikeRegex(ByVal pattern As String) As Regex
        Dim rx As Regex = Nothing
        SyncLock s_Patterns
            If s_Patterns.TryGetValue(pattern, rx) Then Return rx
        End SyncLock
        Dim sb As New StringBuilder("^")
        Dim i As Integer = 0
        While i < pattern.Length
            Dim c As Char = pattern(i)
            Dim close As Integer = If(c = "["c, pattern.IndexOf("]"c, i + 1), -1)
            If c = "*"c Then
                sb.Append(".*")
            ElseIf c = "?"c Then
                sb.Append(".")
            ElseIf c = "#"c Then
                sb.Append("[0-9]")
            ElseIf close > i Then
                Dim body As String = pattern.Substring(i + 1, close - i - 1).Replace("\", "\\").Replace("[", "\[")
                If body.StartsWith("!") Then body = "^" & body.Substring(1)
                sb.Append("[" & body & "]")
                i = close
            Else
                sb.Append(Regex.Escape(c.ToString()))
            End If
            i += 1
        End While
        rx = New Regex(sb.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
        SyncLock s_Patterns
            s_Patterns(pattern) = rx
        End SyncLock
        Return rx
    End Function
End Module

' First(x): the value of the first row of the group (Null included).
<SqliteFunction(Name:="first", Arguments:=1, FuncType:=FunctionType.Aggregate)>
Friend Class FirstAggregate
    Inherits SqliteFunction

    Public Overrides Sub [Step](ByVal args() As Object, ByVal stepNumber As Integer, ByRef contextData As Object)
        If contextData Is Nothing Then contextData = New Object() {args(0)}
    End Sub

    Public Overrides Function Final(ByVal contextData As Object) As Object
        If contextData Is Nothing Then Return DBNull.Value
        Return DirectCast(contextData, Object())(0)
    End Function
End Class

' SQLite's LIKE operator calls like(pattern, value); this one takes Access patterns.
<SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class AccessLike
    Inherits SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If args(0) Is Nothing OrElse args(1) Is Nothing OrElse Convert.IsDBNull(args(0)) OrElse Convert.IsDBNull(args(1)) Then Return DBNull.Value
        Return If(LikeRegex(Convert.ToString(args(0))).IsMatch(Convert.ToString(args(1))), 1L, 0L)
    End Function
End Class
