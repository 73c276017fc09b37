' FileTables in SQLite: a hierarchyid is kept as its text (/1/, /1/2/), a top item has no
' parent_path_locator. What SQL Server adds for them is rewritten here as SQL Server answers it:
' FileTableRootPath() -> '\\MACHINE\MSSQLSERVER\<catalog>'; X.file_stream.GetFileNamespacePath() ->
' '\<table>\<names from the top item down to X>'; X.path_locator.GetLevel() -> its depth (a top item
' is 1); X.IsDescendantOf(Y) -> a prefix test (an item descends from itself); CONVERT((n)(var)char(n),
' x) -> CAST(x AS TEXT) (without a char(n)'s trailing blanks, which SQL Server ignores when it
' compares); and a + beside a string literal or one of these strings -> ||.

Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Module FileTables
    Function FileTableSql(sql As String, db As SqliteConnection) As String
        Dim t = Tokenize(sql), texts As New HashSet(Of Integer)
        ' Table names and aliases (FROM|JOIN table [AS] alias) -> table names.
        Dim tables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To t.Count - 1
            Dim a = NextSig(t, i), b = If(a < 0, -1, NextSig(t, a))
            If a < 0 OrElse Not (IsKeyword(t(i), "FROM") OrElse IsKeyword(t(i), "JOIN")) OrElse Not Regex.IsMatch(t(a), "^(\w+|\[.+\])$") Then Continue For
            tables(Unquote(t(a))) = Unquote(t(a))
            If b >= 0 AndAlso IsKeyword(t(b), "AS") Then b = NextSig(t, b)
            If b >= 0 AndAlso Regex.IsMatch(t(b), "^\w+$") AndAlso Not {"ON", "WHERE", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN", "GROUP", "ORDER"}.Any(Function(k) IsKeyword(t(b), k)) Then tables(t(b)) = Unquote(t(a))
        Next
        ' Right to left, so that arguments are rewritten before the calls that take them.
        For i = t.Count - 1 To 0 Step -1
            Dim open = NextSig(t, i)
            If open < 0 OrElse t(open) <> "(" AndAlso t(i) <> "." Then Continue For
            If IsKeyword(t(i), "FileTableRootPath") Then
                Splice(t, i, Closing(t, open), $"'\\{Environment.MachineName.ToUpperInvariant()}\MSSQLSERVER\{Catalogs.First(Function(c) c.Value Is db).Key}'")
                texts.Add(i)
            ElseIf IsKeyword(t(i), "CONVERT") AndAlso {"char", "varchar", "nchar", "nvarchar"}.Any(Function(k) IsKeyword(t(NextSig(t, open)), k)) Then
                Dim close = Closing(t, open), comma = open + 1, depth = 0
                While depth > 0 OrElse t(comma) <> ","
                    depth += If(t(comma) = "(", 1, If(t(comma) = ")", -1, 0))
                    comma += 1
                End While
                Splice(t, open + 1, comma, "")
                t(i) = "CAST" : t(close) = " AS TEXT)"
                texts.Add(i) : texts.Add(close)
            ElseIf t(i) = "." Then
                Dim method = open, paren = NextSig(t, method)
                If paren < 0 OrElse t(paren) <> "(" OrElse Not {"GetLevel", "IsDescendantOf", "GetFileNamespacePath"}.Any(Function(k) IsKeyword(t(method), k)) Then Continue For
                Dim close = Closing(t, paren), s = PrevSig(t, i), dot = PrevSig(t, s)
                If dot >= 0 AndAlso t(dot) = "." Then s = PrevSig(t, dot)
                Dim x = String.Concat(t.GetRange(s, i - s)), arg = String.Concat(t.GetRange(paren + 1, close - paren - 1))
                Select Case t(method).ToLowerInvariant()
                    Case "getlevel" : Splice(t, s, close, $"(length({x}) - length(replace({x}, '/', '')) - 1)")
                    Case "isdescendantof" : Splice(t, s, close, $"(instr({x}, {arg}) = 1)")
                    Case Else
                        Dim own = If(s = PrevSig(t, i), "", Unquote(t(s))), table As String = Nothing
                        If Not tables.TryGetValue(If(own = "", tables.Keys.FirstOrDefault(), own), table) Then table = own
                        Splice(t, s, close, $"('\{table}' || (SELECT group_concat('\' || ft.name, '' ORDER BY length(ft.path_locator)) " &
                                            $"FROM [{table}] ft WHERE instr({If(own = "", $"[{table}]", t(s))}.path_locator, ft.path_locator) = 1))")
                        texts.Add(s)
                End Select
            End If
        Next
        For i = 0 To t.Count - 1
            Dim a = PrevSig(t, i), b = NextSig(t, i)
            If t(i) = "+" AndAlso {a, b}.Any(Function(k) k >= 0 AndAlso (texts.Contains(k) OrElse t(k).StartsWith("'"))) Then t(i) = "||"
        Next
        Return String.Concat(t)
    End Function

    ' Puts text in place of tokens first to last.
    Sub Splice(t As List(Of String), first As Integer, last As Integer, text As String)
        For k = first To last : t(k) = "" : Next
        t(first) = text
    End Sub

    ' The index of the ")" that closes the "(" at i.
    Function Closing(t As List(Of String), i As Integer) As Integer
        Dim depth = 0
        For j = i To t.Count - 1
            depth += If(t(j) = "(", 1, If(t(j) = ")", -1, 0))
            If depth = 0 Then Return j
        Next
        Return t.Count - 1
    End Function

    Function PrevSig(t As List(Of String), i As Integer) As Integer
        For j = i - 1 To 0 Step -1
            If IsSig(t(j)) Then Return j
        Next
        Return -1
    End Function
End Module
