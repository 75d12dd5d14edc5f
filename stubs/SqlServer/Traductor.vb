' Stand-in for SQL Server: rewrites the T-SQL the add-on sends into PostgreSQL, token by token (no full parser).
Public Class ErrorSql
    Inherits Exception
    Public ReadOnly Numero As Integer
    Public Sub New(n As Integer, m As String)
        MyBase.New(m)
        Numero = n
    End Sub
End Class

' One statement to run; Salto >= 0 marks an IF condition whose body is the next Salto steps.
Public Class Paso
    Public Sql As String
    Public Nombres As New List(Of String)
    Public Salto As Integer = -1
End Class

Public Module Traductor
    Private ReadOnly Lexico As New Regex("'(?:[^']|'')*'?|\[[^\]]*\]|""[^""]*""|@@?\w+|\d+(?:\.\d+)?|\w+|--[^\n]*|/\*[\s\S]*?\*/|\s+|.", RegexOptions.Compiled)
    Private ReadOnly Cortes As New HashSet(Of String) From {"SELECT", "INSERT", "UPDATE", "DELETE", "IF", "BEGIN", "END", "EXEC", "EXECUTE"}
    Private ReadOnly Sentencias As New HashSet(Of String) From {"SELECT", "INSERT", "UPDATE", "DELETE", "WITH", "SET", "CREATE", "ALTER", "DROP", "TRUNCATE", "VALUES", "COMMIT", "ROLLBACK", "DECLARE", "FETCH", "DISCARD", "SHOW"}
    ''' <summary>
    ''' GETDATE() becomes localtimestamp, which PostgreSQL fixes at the start of the current
    ''' transaction, while SQL Server's GETDATE reads the clock for each statement. SCOPE_IDENTITY()
    ''' becomes lastval(), the last value any sequence gave in the session, not limited to the
    ''' current scope as in SQL Server.
    ''' </summary>
    Private ReadOnly Sin As New Dictionary(Of String, String) From {{"GETDATE", "localtimestamp"}, {"SCOPE_IDENTITY", "lastval()"}}

    Public Function Plan(sql As String) As List(Of Paso)
        Dim s = Dividir(Lex(sql)), pasos As New List(Of Paso), i = 0
        Armar(s, i, pasos, False)
        Return pasos
    End Function

    Private Function Up(s As String) As String
        Return s.ToUpperInvariant()
    End Function

    Private Function En(t As List(Of String), i As Integer) As String
        Return If(i >= 0 AndAlso i < t.Count, t(i), "")
    End Function

    Private Function Sig(t As List(Of String), i As Integer) As Integer
        i += 1
        While i < t.Count AndAlso t(i) = " "
            i += 1
        End While
        Return i
    End Function

    Private Function Lex(sql As String) As List(Of String)
        Dim t As New List(Of String)
        For Each m As Match In Lexico.Matches(sql)
            Dim s = m.Value
            If s.StartsWith("--") OrElse s.StartsWith("/*") OrElse s.Trim() = "" Then s = " "
            If s.Length > 1 AndAlso s.StartsWith("[") Then s = s.Substring(1, s.Length - 2)
            If s.StartsWith("'") AndAlso Up(En(t, t.Count - 1)) = "N" Then t.RemoveAt(t.Count - 1)
            If s = " " AndAlso En(t, t.Count - 1) = " " Then Continue For
            t.Add(s)
        Next
        For i = t.Count - 2 To 0 Step -1
            If Up(t(i)) = "DBO" AndAlso t(i + 1) = "." Then t.RemoveRange(i, 2)
        Next
        Return t
    End Function

    ' Splits a batch into statements: at ';' and where a statement keyword starts at depth 0.
    Private Function Dividir(t As List(Of String)) As List(Of List(Of String))
        Dim r As New List(Of List(Of String)), c As New List(Of String)
        Dim prof = 0, casos = 0, sel = False, previo = ""
        For Each s In t
            Dim u = Up(s)
            If s = "(" Then prof += 1
            If s = ")" Then prof -= 1
            If u = "CASE" Then casos += 1
            If u = "END" AndAlso casos > 0 Then casos -= 1 : u = ""
            Dim corta = prof = 0 AndAlso (s = ";" OrElse Cortes.Contains(u))
            If corta AndAlso u = "SELECT" AndAlso c.Count > 0 Then
                Dim f = Up(c(0))
                corta = Not (previo = "UNION" OrElse previo = "ALL" OrElse previo = "EXCEPT" OrElse previo = "INTERSECT" OrElse ((f = "INSERT" OrElse f = "WITH") AndAlso Not sel))
            End If
            If corta AndAlso c.Count > 0 Then
                While c(c.Count - 1) = " " : c.RemoveAt(c.Count - 1) : End While
                r.Add(c)
                c = New List(Of String)
                sel = False
            End If
            If prof = 0 AndAlso (u = "SELECT" OrElse u = "VALUES") Then sel = True
            If s <> ";" AndAlso (c.Count > 0 OrElse s <> " ") Then c.Add(s)
            If s <> " " Then previo = u
        Next
        If c.Count > 0 Then r.Add(c)
        Return r
    End Function

    Private Sub Armar(s As List(Of List(Of String)), ByRef i As Integer, pasos As List(Of Paso), uno As Boolean)
        While i < s.Count
            Dim st = s(i), u = Up(st(0))
            i += 1
            If u = "BEGIN" AndAlso st.Count = 1 Then
                While i < s.Count AndAlso Not (Up(s(i)(0)) = "END" AndAlso s(i).Count = 1)
                    Armar(s, i, pasos, True)
                End While
                i += 1
            ElseIf u = "IF" Then
                Dim p As New Paso
                p.Sql = "SELECT CASE WHEN " & Expr(st, Sig(st, 0), st.Count, p.Nombres) & " THEN 1 ELSE 0 END"
                pasos.Add(p)
                Dim antes = pasos.Count
                Armar(s, i, pasos, True)
                p.Salto = pasos.Count - antes
            ElseIf Not (u = "END" AndAlso st.Count = 1) Then
                pasos.Add(Traducir(st, i = 1))
            End If
            If uno Then Exit While
        End While
    End Sub

    Private Function Traducir(st As List(Of String), primera As Boolean) As Paso
        Dim p As New Paso, u = Up(st(0))
        If u = "EXEC" OrElse u = "EXECUTE" Then
            p.Sql = Llamada(st, Sig(st, 0), p.Nombres)
        ElseIf primera AndAlso (Char.IsLetter(st(0)(0)) OrElse st(0)(0) = "_"c) AndAlso Not Sentencias.Contains(u) Then
            p.Sql = Llamada(st, 0, p.Nombres)
        Else
            If u = "DELETE" AndAlso Up(En(st, Sig(st, 0))) <> "FROM" Then st.Insert(1, " FROM")
            p.Sql = Expr(st, 0, st.Count, p.Nombres)
        End If
        Return p
    End Function

    ' exec name a, b → SELECT * FROM name('a', 'b'): every literal goes quoted so PostgreSQL casts it.
    Private Function Llamada(st As List(Of String), i As Integer, nombres As List(Of String)) As String
        Dim j = i
        While j < st.Count AndAlso st(j) <> " "
            j += 1
        End While
        Dim args As New List(Of String)
        For Each r In Partir(st, j, st.Count)
            Dim a = st.GetRange(r.Item1, r.Item2 - r.Item1).Where(Function(x) x <> " ").ToList()
            If a.Count = 0 AndAlso j >= st.Count Then Continue For
            Dim signo = If(a.Count = 2 AndAlso (a(0) = "-" OrElse a(0) = "+"), a(0), ""), v = En(a, a.Count - 1)
            If a.Count <> If(signo = "", 1, 2) OrElse Not Regex.IsMatch(v, "^['@\w]") Then Throw New ErrorSql(102, "Incorrect syntax near '" & En(a, 0) & "'.")
            If v.StartsWith("'") OrElse Up(v) = "NULL" Then
                args.Add(v)
            ElseIf v.StartsWith("@") Then
                args.Add(Expr(a, 0, 1, nombres))
            Else
                args.Add("'" & signo & v & "'")
            End If
        Next
        Return "SELECT * FROM " & String.Concat(st.GetRange(i, j - i)) & "(" & String.Join(", ", args) & ")"
    End Function

    Private Function Cierre(t As List(Of String), j As Integer, b As Integer) As Integer
        Dim d = 0
        For k = j To b - 1
            If t(k) = "(" Then d += 1
            If t(k) = ")" Then d -= 1
            If d = 0 Then Return k
        Next
        Throw New ErrorSql(102, "Incorrect syntax near '('.")
    End Function

    Private Function Partir(t As List(Of String), a As Integer, b As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim r As New List(Of Tuple(Of Integer, Integer)), d = 0, ini = a
        For k = a To b - 1
            If t(k) = "(" Then d += 1
            If t(k) = ")" Then d -= 1
            If d = 0 AndAlso t(k) = "," Then r.Add(Tuple.Create(ini, k)) : ini = k + 1
        Next
        r.Add(Tuple.Create(ini, b))
        Return r
    End Function

    Private Function UltimaSig(o As List(Of String)) As Integer
        Dim k = o.Count - 1
        While k >= 0 AndAlso o(k).Trim() = ""
            k -= 1
        End While
        Return k
    End Function

    ' Translates tokens a..b-1 of one statement (recursing into CONVERT / year arguments).
    Private Function Expr(t As List(Of String), a As Integer, b As Integer, nombres As List(Of String)) As String
        Dim o As New List(Of String), limites As New Dictionary(Of Integer, String), d = 0, i = a
        While i < b
            Dim s = t(i), u = Up(s), j = Sig(t, i)
            Dim ant = En(o, UltimaSig(o)), uant = Up(ant)
            If s = "(" Then
                d += 1
                o.Add(s)
            ElseIf s = ")" Then
                If limites.ContainsKey(d) Then o.Add(" LIMIT " & limites(d)) : limites.Remove(d)
                d -= 1
                o.Add(s)
            ElseIf u = "TOP" AndAlso (uant = "SELECT" OrElse uant = "DISTINCT") Then
                If En(t, j) = "(" Then
                    Dim k = Cierre(t, j, b)
                    limites(d) = Expr(t, j + 1, k, nombres)
                    i = k
                Else
                    limites(d) = En(t, j)
                    i = j
                End If
            ElseIf Sin.ContainsKey(u) AndAlso En(t, j) = "(" AndAlso En(t, Sig(t, j)) = ")" Then
                o.Add(Sin(u))
                i = Sig(t, j)
            ElseIf u = "CONVERT" AndAlso En(t, j) = "(" Then
                Dim k = Cierre(t, j, b), ps = Partir(t, j + 1, k)
                If ps.Count < 2 Then Throw New ErrorSql(102, "Incorrect syntax near 'CONVERT'.")
                Dim tipo = String.Concat(t.GetRange(ps(0).Item1, ps(0).Item2 - ps(0).Item1)).Trim().ToLowerInvariant()
                Dim e = Expr(t, ps(1).Item1, ps(1).Item2, nombres)
                Dim estilo = If(ps.Count > 2, String.Concat(t.GetRange(ps(2).Item1, ps(2).Item2 - ps(2).Item1)).Trim(), "")
                ' Only styles 103 and 105 are honoured, and they always give text whatever target
                ' type is named. Any other style is dropped, whereas SQL Server formats by it:
                ' CONVERT(varchar, d, 112) gives yyyymmdd there but plain ::text here.
                If estilo = "105" OrElse estilo = "103" Then
                    o.Add("to_char(" & e & If(estilo = "105", ", 'DD-MM-YYYY')", ", 'DD/MM/YYYY')"))
                ElseIf tipo.Contains("char") Then
                    o.Add("(" & e & ")::text")
                Else
                    o.Add("CAST(" & e & " AS " & If(tipo.Contains("datetime"), "timestamp", If(tipo = "bit", "boolean", tipo)) & ")")
                End If
                i = k
            ElseIf u = "YEAR" AndAlso En(t, j) = "(" Then
                Dim k = Cierre(t, j, b)
                o.Add("extract(year from " & Expr(t, j + 1, k, nombres) & ")::int")
                i = k
            ElseIf u = "@@IDENTITY" Then
                ' @@IDENTITY also maps to lastval(), so it gives the last sequence value taken in
                ' the session rather than SQL Server's last identity value.
                o.Add("lastval()")
            ElseIf s.StartsWith("@") AndAlso s.Length > 1 Then
                Dim n = s.Substring(1).ToLowerInvariant()
                If Not nombres.Contains(n) Then nombres.Add(n)
                o.Add("$" & (nombres.IndexOf(n) + 1))
            ElseIf u = "LIKE" Then
                Dim k = UltimaSig(o)
                If Up(En(o, k)) = "NOT" Then k = UltimaSig(o.GetRange(0, k))
                If k >= 0 AndAlso Regex.IsMatch(o(k), "^(\w+|""[^""]*"")$") AndAlso Not Char.IsDigit(o(k)(0)) Then o(k) &= "::text"
                ' ILIKE ignores case whatever the collation, whereas SQL Server's LIKE follows the
                ' collation and is case-sensitive under a case-sensitive one.
                o.Add("ILIKE")
            ElseIf s = "+" AndAlso (ant.StartsWith("'") OrElse ant.EndsWith("::text") OrElse ant.StartsWith("to_char(") OrElse
                                    En(t, j).StartsWith("'") OrElse (Up(En(t, j)) = "CONVERT" AndAlso Up(En(t, Sig(t, Sig(t, j)))).Contains("CHAR"))) Then
                o.Add("||")
            Else
                If (Char.IsLetter(s(0)) OrElse s(0) = "_"c) AndAlso o.Count > 0 AndAlso Char.IsDigit(o(o.Count - 1)(0)) Then o.Add(" ")
                o.Add(s)
            End If
            i += 1
        End While
        If limites.ContainsKey(d) Then o.Add(" LIMIT " & limites(d))
        Return String.Concat(o)
    End Function
End Module
