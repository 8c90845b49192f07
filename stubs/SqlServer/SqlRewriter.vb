' SQL Server stand-in: rewrites the T-SQL forms that the project's SQL uses into SQLite's dialect.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Public Module SqlRewriter

    ' A schema script: text columns compare case-insensitively as on SQL Server, decimal keeps its
    ' precision and scale in the declared type name (SQLite drops what stands in brackets).
    Public Function RewriteScript(ByVal script As String) As String
        script = Regex.Replace(script, "(?im)^\s*GO\s*$", "")
        script = Regex.Replace(script, "(?i)\b(decimal|numeric)\s*\(\s*(\d+)\s*,\s*(\d+)\s*\)", "decimal_$2_$3")
        script = Regex.Replace(script, "(?i)\(\s*max\s*\)", "")
        ' Only lines that start with a column name followed by a text type get NOCASE, and NOCASE
        ' folds only ASCII letters, unlike SQL Server's case-insensitive collations.
        script = Regex.Replace(script, "(?im)^(\s*\w+\s+)(nvarchar|varchar|nchar|char|ntext|text|uniqueidentifier|sysname)\b(\s*\(\s*\d+\s*\))?",
                               Function(m) m.Groups(1).Value & m.Groups(2).Value.ToLowerInvariant() & m.Groups(3).Value & " COLLATE NOCASE")
        Return Rewrite(script)
    End Function

    Public Function Rewrite(ByVal sql As String) As String
        Dim t = Tokenize(sql)
        For i = 0 To t.Count - 1
            Dim tok = t(i)
            If tok.StartsWith("'") Then
                t(i) = RewriteLiteral(tok)
                If i > 0 AndAlso t(i - 1).Equals("N", StringComparison.OrdinalIgnoreCase) Then t(i - 1) = ""
            ElseIf tok = "+" AndAlso (NextWord(t, i, -1).StartsWith("'") OrElse NextWord(t, i, 1).StartsWith("'")) Then
                t(i) = "||"
            ElseIf tok.Equals("ISNULL", StringComparison.OrdinalIgnoreCase) Then
                t(i) = "IFNULL"
            ElseIf tok.Equals("LEN", StringComparison.OrdinalIgnoreCase) AndAlso NextWord(t, i, 1) = "(" Then
                t(i) = "LENGTH"
            ElseIf tok.Equals("GETDATE", StringComparison.OrdinalIgnoreCase) AndAlso NextWord(t, i, 1) = "(" Then
                ' This yields local time as text with fractional seconds rather than a datetime
                ' value.
                t(i) = "strftime"
                t(NextIndex(t, i, 1)) = "('%Y-%m-%d %H:%M:%f','now','localtime'"
            End If
        Next
        MoveCaseAliases(t)
        Return String.Concat(t)
    End Function

    ' 'Name = CASE ... END' as a select item becomes 'CASE ... END AS Name'.
    Private Sub MoveCaseAliases(ByVal t As List(Of String))
        For i = 0 To t.Count - 1
            If Not IsWord(t(i)) Then Continue For
            Dim eq = NextIndex(t, i, 1)
            If eq < 0 OrElse t(eq) <> "=" Then Continue For
            Dim cs = NextIndex(t, eq, 1)
            If cs < 0 OrElse Not t(cs).Equals("CASE", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim before = NextWord(t, i, -1)
            If Not (before = "," OrElse before.Equals("SELECT", StringComparison.OrdinalIgnoreCase) OrElse before.Equals("DISTINCT", StringComparison.OrdinalIgnoreCase)) Then Continue For
            Dim depth = 0, k = cs
            For k = cs To t.Count - 1
                If t(k).Equals("CASE", StringComparison.OrdinalIgnoreCase) Then depth += 1
                If t(k).Equals("END", StringComparison.OrdinalIgnoreCase) Then depth -= 1
                If depth = 0 Then Exit For
            Next
            If k >= t.Count Then Continue For
            Dim name = t(i)
            For j = i To cs - 1
                t(j) = ""
            Next
            t(k) = t(k) & " AS " & name
        Next
    End Sub

    ' '{guid}' loses its braces; a date in ISO or US form takes the form in which dates are stored.
    Private Function RewriteLiteral(ByVal lit As String) As String
        Dim body = lit.Substring(1, lit.Length - 2)
        If Regex.IsMatch(body, "^\{[0-9A-Fa-f]{8}(-[0-9A-Fa-f]{4}){3}-[0-9A-Fa-f]{12}\}$") Then Return "'" & body.Trim("{"c, "}"c) & "'"
        If Regex.IsMatch(body, "^(\d{4}-\d{1,2}-\d{1,2}|\d{1,2}/\d{1,2}/\d{4})([ T]\d{1,2}:\d{2}(:\d{2}(\.\d{1,7})?)?( ?[AaPp][Mm])?)?$") Then
            Dim dt As Date
            If Date.TryParse(body, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return "'" & TdsReader.FormatDate(dt) & "'"
        End If
        Return lit
    End Function

    Private Function IsWord(ByVal tok As String) As Boolean
        Return tok <> "" AndAlso (Char.IsLetter(tok(0)) OrElse tok(0) = "_"c OrElse tok(0) = "["c)
    End Function

    Private Function NextIndex(ByVal t As List(Of String), ByVal i As Integer, ByVal dir As Integer) As Integer
        Dim j = i + dir
        While j >= 0 AndAlso j < t.Count AndAlso (t(j).Trim() = "" OrElse t(j).StartsWith("--") OrElse t(j).StartsWith("/*"))
            j += dir
        End While
        Return If(j >= 0 AndAlso j < t.Count, j, -1)
    End Function

    Private Function NextWord(ByVal t As List(Of String), ByVal i As Integer, ByVal dir As Integer) As String
        Dim j = NextIndex(t, i, dir)
        Return If(j < 0, "", t(j))
    End Function

    Private Function Tokenize(ByVal sql As String) As List(Of String)
        Dim t As New List(Of String)
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            Dim j = i + 1
            If c = "'"c Then
                Do While j < sql.Length
                    If sql(j) = "'"c Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 2 : Continue Do
                        j += 1 : Exit Do
                    End If
                    j += 1
                Loop
            ElseIf c = "["c Then
                j = sql.IndexOf("]"c, i) + 1
                If j = 0 Then j = sql.Length
            ElseIf c = "-"c AndAlso j < sql.Length AndAlso sql(j) = "-"c Then
                j = sql.IndexOf(vbLf, i)
                If j < 0 Then j = sql.Length
            ElseIf c = "/"c AndAlso j < sql.Length AndAlso sql(j) = "*"c Then
                j = sql.IndexOf("*/", i + 2) + 2
                If j = 1 Then j = sql.Length
            ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "@"c OrElse sql(j) = "#"c OrElse sql(j) = "$"c)
                    j += 1
                End While
            ElseIf Char.IsWhiteSpace(c) Then
                While j < sql.Length AndAlso Char.IsWhiteSpace(sql(j))
                    j += 1
                End While
            End If
            t.Add(sql.Substring(i, j - i))
            i = j
        End While
        Return t
    End Function
End Module
