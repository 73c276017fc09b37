' T-SQL to SQLite: a small tokenizer, statement splitting, the few translations needed, and the
' answer tokens. Result columns are typed from SQLite's declared column types.

Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

' A result column: its TDS type byte, its length in bytes (-1 = max, sent as PLP), precision, scale.
Class Col
    Public Name As String, Type As Byte, Size As Integer, Precision As Byte, Scale As Byte

    Sub New(type As Byte, size As Integer, Optional precision As Integer = 0, Optional scale As Integer = 0)
        Me.Type = type : Me.Size = size : Me.Precision = CByte(Math.Min(precision, 38)) : Me.Scale = CByte(scale)
    End Sub
End Class

Module SqlRunner
    ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ' Runs a batch into t; False when a statement failed (the rest of the batch is then skipped).
    Function Execute(db As SqliteConnection, sql As String, params As List(Of (Name As String, Value As Object)),
                     s As Session, t As Tokens, inProc As Boolean) As Boolean
        Dim doneToken = If(inProc, CByte(&HFF), CByte(&HFD))
        If sql.Contains("sys.", StringComparison.OrdinalIgnoreCase) Then RefreshSys(db)
        For Each stmt In SplitStatements(Tokenize(sql))
            If IsKeyword(stmt(0), "SET") Then ApplySet(stmt, s) : Continue For
            ' While FMTONLY is on, only queries run, and they send their column metadata alone.
            If s.FmtOnly AndAlso Not IsKeyword(stmt(0), "SELECT") AndAlso Not IsKeyword(stmt(0), "WITH") Then Continue For
            Dim text = FileTableSql(Translate(stmt), db)
            Try
                Using cmd As New SqliteCommand(text, db)
                    For Each p In If(params, New List(Of (Name As String, Value As Object)))
                        cmd.Parameters.AddWithValue(If(p.Name = "@", "@_", p.Name), p.Value)
                    Next
                    Using rd = cmd.ExecuteReader()
                        If rd.FieldCount > 0 Then
                            Dim rows = WriteResult(db, rd, s.FmtOnly, t)
                            t.Done(doneToken, If(s.NoCount OrElse s.FmtOnly, 1, &H11), &HC1, rows)
                        ElseIf {"INSERT", "UPDATE", "DELETE", "REPLACE"}.Any(Function(k) IsKeyword(stmt(0), k)) Then
                            t.Done(doneToken, If(s.NoCount, 1, &H11), 0, rd.RecordsAffected)
                        Else
                            t.Done(doneToken, 1, 0, 0) ' DDL and the like: no row count
                        End If
                    End Using
                End Using
            Catch ex As Exception
                Log($"error: {ex.Message} in: {text}")
                ' Every failure is reported as error 50000 with SQLite's message. SQL Server would
                ' give its own error number and text for the same fault.
                t.Message(50000, 1, 16, ex.Message)
                t.Done(doneToken, 3, 0, 0)
                Return False
            End Try
        Next
        Return True
    End Function

    ' sys.tables(name, is_filetable) from the catalog's tables; FileTables have these fixed columns.
    Sub RefreshSys(db As SqliteConnection)
        ' This sys.tables has just these two columns, while SQL Server's has many more. It is
        ' rebuilt only for a batch whose text contains "sys.".
        Run(db, "DELETE FROM sys.tables; INSERT INTO sys.tables SELECT m.name, " &
                "(SELECT count(*) FROM pragma_table_info(m.name, 'main') p WHERE lower(p.name) IN ('stream_id', 'file_stream', 'path_locator')) = 3 " &
                "FROM main.sqlite_master m WHERE m.type = 'table' AND m.name NOT LIKE 'sqlite%'")
    End Sub

    Sub ApplySet(stmt As List(Of String), s As Session)
        Dim value = IsKeyword(stmt.Last(), "ON")
        ' Only FMTONLY and NOCOUNT take effect here. Any other SET option, which SQL Server would
        ' apply, is dropped without an error.
        Select Case stmt(NextSig(stmt, 0)).ToUpperInvariant()
            Case "FMTONLY" : s.FmtOnly = value
            Case "NOCOUNT" : s.NoCount = value
        End Select
    End Sub

#Region "Tokens and translation"
    ' Whitespace, comments, 'strings' (N'...' too), [names], "names", words (incl. @vars) and symbols.
    Function Tokenize(sql As String) As List(Of String)
        Dim list As New List(Of String), i = 0
        Dim at = Function(k As Integer) If(k < sql.Length, sql(k), ChrW(0))
        Dim isWord = Function(c As Char) Char.IsLetterOrDigit(c) OrElse "_@#$".Contains(c)
        While i < sql.Length
            Dim c = sql(i), j = i + 1
            If Char.IsWhiteSpace(c) Then
                While Char.IsWhiteSpace(at(j)) : j += 1 : End While
            ElseIf c = "-"c AndAlso at(j) = "-"c Then
                j = sql.IndexOf(vbLf, i)
                If j < 0 Then j = sql.Length
            ElseIf c = "/"c AndAlso at(j) = "*"c Then
                j = sql.IndexOf("*/", i + 2)
                j = If(j < 0, sql.Length, j + 2)
            ElseIf "'""[".Contains(c) OrElse "Nn".Contains(c) AndAlso at(j) = "'"c Then
                If c = "N"c OrElse c = "n"c Then j += 1 : c = "'"c
                Dim close = If(c = "["c, "]"c, c)
                While j < sql.Length
                    j += 1
                    If sql(j - 1) = close Then
                        If at(j) <> close Then Exit While
                        j += 1
                    End If
                End While
            ElseIf isWord(c) Then
                While isWord(at(j)) : j += 1 : End While
            End If
            list.Add(sql.Substring(i, j - i))
            i = j
        End While
        Return list
    End Function

    Function IsSig(token As String) As Boolean
        Return token.Length > 0 AndAlso Not Char.IsWhiteSpace(token(0)) AndAlso Not token.StartsWith("--") AndAlso Not token.StartsWith("/*")
    End Function

    Function NextSig(tokens As List(Of String), i As Integer) As Integer
        For j = i + 1 To tokens.Count - 1
            If IsSig(tokens(j)) Then Return j
        Next
        Return -1
    End Function

    Function IsKeyword(token As String, keyword As String) As Boolean
        Return String.Equals(token, keyword, StringComparison.OrdinalIgnoreCase)
    End Function

    Function Unquote(token As String) As String
        If token.StartsWith("[") Then Return token.Trim("["c, "]"c).Replace("]]", "]")
        If token.StartsWith("""") Then Return token.Trim(""""c).Replace("""""", """")
        Return token
    End Function

    ' Splits at ";" and around session SET statements (SET option ON|OFF|value), which may follow
    ' a statement without a ";" as in "Select * from [T] SET FMTONLY OFF". Statements come trimmed.
    Function SplitStatements(tokens As List(Of String)) As List(Of List(Of String))
        Dim result As New List(Of List(Of String)), current As New List(Of String), i = 0
        Dim flush = Sub()
                        Dim first = current.FindIndex(AddressOf IsSig), last = current.FindLastIndex(AddressOf IsSig)
                        If first >= 0 Then result.Add(current.GetRange(first, last - first + 1))
                        current.Clear()
                    End Sub
        While i < tokens.Count
            If tokens(i) = ";" Then
                flush() : i += 1
            ElseIf IsSessionSet(tokens, i) Then
                flush()
                Do
                    current.Add(tokens(i)) : i += 1
                Loop Until i >= tokens.Count OrElse tokens(i) = ";" OrElse tokens(i).Contains(vbLf) OrElse
                           IsKeyword(current.Last(), "ON") OrElse IsKeyword(current.Last(), "OFF")
                flush()
            Else
                current.Add(tokens(i)) : i += 1
            End If
        End While
        flush()
        Return result
    End Function

    ' SET followed by a bare word and a word, number or string: not an UPDATE's "SET col = ...".
    Function IsSessionSet(tokens As List(Of String), i As Integer) As Boolean
        If Not IsKeyword(tokens(i), "SET") Then Return False
        Dim a = NextSig(tokens, i), b = If(a < 0, -1, NextSig(tokens, a))
        Return b >= 0 AndAlso Char.IsLetter(tokens(a)(0)) AndAlso (Char.IsLetterOrDigit(tokens(b)(0)) OrElse tokens(b)(0) = "'"c)
    End Function

    ' N'..' -> '..'; a bare @ -> @_ (bound from the parameter named "@"); dbo. prefixes dropped;
    ' UPDATE [T] SET [T].[c] = .. -> UPDATE [T] SET [c] = .. (SQLite takes no qualified SET columns).
    Function Translate(stmt As List(Of String)) As String
        Dim toks As New List(Of String)(stmt)
        For i = 0 To toks.Count - 1
            Dim tk = toks(i)
            If tk = "@" Then
                toks(i) = "@_"
            ElseIf tk.Length > 1 AndAlso "Nn".Contains(tk(0)) AndAlso tk(1) = "'"c Then
                toks(i) = tk.Substring(1)
            ElseIf IsKeyword(Unquote(tk), "dbo") AndAlso i + 1 < toks.Count AndAlso toks(i + 1) = "." Then
                toks(i) = "" : toks(i + 1) = ""
            End If
        Next
        If IsKeyword(toks(0), "UPDATE") Then
            Dim tableAt = NextSig(toks, 0), depth = 0
            Dim k = If(tableAt < 0, -1, NextSig(toks, tableAt))
            While k >= 0 AndAlso Not IsKeyword(toks(k), "SET")
                k = NextSig(toks, k)
            End While
            While k >= 0
                depth += If(toks(k) = "(", 1, If(toks(k) = ")", -1, 0))
                If depth = 0 AndAlso (IsKeyword(toks(k), "WHERE") OrElse IsKeyword(toks(k), "FROM")) Then Exit While
                Dim nx = NextSig(toks, k)
                If nx >= 0 AndAlso toks(nx) = "." AndAlso Unquote(toks(k)).Equals(Unquote(toks(tableAt)), StringComparison.OrdinalIgnoreCase) Then
                    toks(k) = "" : toks(nx) = ""
                End If
                k = nx
            End While
        End If
        Return String.Concat(toks)
    End Function
#End Region

#Region "Results"
    ' COLMETADATA, then the rows unless only metadata is wanted; returns the row count. It is built
    ' aside first so that a value that cannot be converted leaves nothing half-written.
    Function WriteResult(db As SqliteConnection, rd As SqliteDataReader, metadataOnly As Boolean, t As Tokens) As Integer
        Dim schema = rd.GetSchemaTable(), rows As New List(Of Object())
        While rd.Read()
            Dim row(rd.FieldCount - 1) As Object
            rd.GetValues(row)
            rows.Add(row)
        End While
        Dim cols As New List(Of Col)
        For i = 0 To rd.FieldCount - 1
            Dim info = schema.Rows(i), column = TryCast(info("BaseColumnName"), String), c As Col = Nothing
            If Not String.IsNullOrEmpty(column) Then c = ColumnType(DeclaredType(db, info("BaseTableName"), info("BaseCatalogName"), column))
            c = If(c, Infer(rows, i))
            ' Like SQL Server, an expression without an alias has no name.
            c.Name = rd.GetName(i)
            If String.IsNullOrEmpty(column) AndAlso Not Regex.IsMatch(c.Name, "^\w+$") Then c.Name = ""
            cols.Add(c)
        Next
        Using r As New Tokens()
            r.Write(CByte(&H81)) : r.Write(CUShort(cols.Count))
            For Each c In cols
                ' Every column is flagged nullable here, whatever the table declares, whereas SQL
                ' Server reports each column's own nullability.
                r.Write(0) : r.Write(CUShort(&H9)) : r.Write(c.Type) ' user type; nullable, updatability unknown
                Select Case c.Type
                    Case &H6A : r.Write(CByte(17)) : r.Write(c.Precision) : r.Write(c.Scale)
                    ' Every string column carries the same fixed collation, whatever SQLite
                    ' collates it by, while SQL Server reports each column's own collation.
                    Case &HE7 : r.Write(CUShort(If(c.Size < 0, &HFFFF, c.Size))) : r.Write(Collation)
                    Case &HA5 : r.Write(CUShort(If(c.Size < 0, &HFFFF, c.Size)))
                    Case Else : r.Write(CByte(c.Size))
                End Select
                r.Str8(c.Name)
            Next
            If Not metadataOnly Then
                For Each row In rows
                    r.Write(CByte(&HD1))
                    For i = 0 To cols.Count - 1
                        WriteValue(r, cols(i), row(i))
                    Next
                Next
            End If
            t.Write(r.ToArray())
        End Using
        Return rows.Count
    End Function

    Function DeclaredType(db As SqliteConnection, table As Object, schema As Object, column As String) As String
        Using cmd As New SqliteCommand("SELECT type FROM pragma_table_info($t, $s) WHERE name = $c COLLATE NOCASE", db)
            cmd.Parameters.AddWithValue("$t", table) : cmd.Parameters.AddWithValue("$s", schema)
            cmd.Parameters.AddWithValue("$c", column)
            Return If(TryCast(cmd.ExecuteScalar(), String), "")
        End Using
    End Function

    ' The SQL Server type a declared SQLite column type stands for; Nothing when it names none.
    Function ColumnType(declared As String) As Col
        Dim m = Regex.Match(declared, "^\s*(\w+)[^(]*(?:\(\s*(-?\w+)\s*(?:,\s*(\d+)\s*)?\))?")
        Dim name = m.Groups(1).Value.ToLowerInvariant(), size, scale As Integer
        Integer.TryParse(m.Groups(2).Value, size) : Integer.TryParse(m.Groups(3).Value, scale)
        Select Case name
            Case "bigint" : Return New Col(&H26, 8)
            Case "int", "integer", "mediumint" : Return New Col(&H26, 4)
            Case "smallint" : Return New Col(&H26, 2)
            Case "tinyint" : Return New Col(&H26, 1)
            Case "bit", "boolean" : Return New Col(&H68, 1)
            Case "float", "double" : Return New Col(&H6D, 8)
            Case "real" : Return New Col(&H6D, 4)
            Case "decimal", "numeric" : Return New Col(&H6A, 17, If(size > 0, size, 18), scale)
            ' Money columns go out as decimal(19,4), not as SQL Server's money type.
            Case "money", "smallmoney" : Return New Col(&H6A, 17, 19, 4)
            ' All date and time kinds go out as datetime. So, unlike in SQL Server, datetime2
            ' values lose precision, and date or time columns come back with both a date and a
            ' time part.
            Case "datetime", "smalldatetime", "datetime2", "date", "time" : Return New Col(&H6F, 8)
            Case "uniqueidentifier" : Return New Col(&H24, 16)
            Case "binary", "varbinary", "blob", "image" : Return New Col(&HA5, If(size > 0 AndAlso size <= 8000, size, -1))
        End Select
        If {"char", "text", "clob", "xml", "sysname"}.Any(Function(k) name.Contains(k)) Then
            ' Text and xml columns are sent as nvarchar, so a client sees nvarchar where SQL
            ' Server would report text, ntext or xml.
            Return New Col(&HE7, If(size > 0 AndAlso size <= 4000, size * 2, -1))
        End If
        Return Nothing
    End Function

    ' For an expression: the widest kind of value it gave (integer < real < text < blob); int if none.
    Function Infer(rows As List(Of Object()), i As Integer) As Col
        ' Expression columns are typed from the values in the result, not from the expression as
        ' in SQL Server. So an empty result, or one holding only NULLs, comes back as int whatever
        ' the expression.
        Dim kind = 0, big = False
        For Each row In rows
            Dim v = row(i)
            If TypeOf v Is Long Then big = big OrElse CLng(v) <> CInt(Math.Clamp(CLng(v), Integer.MinValue, Integer.MaxValue))
            kind = Math.Max(kind, If(TypeOf v Is Double, 2, If(TypeOf v Is String, 3, If(TypeOf v Is Byte(), 4, 0))))
        Next
        Select Case kind
            Case 2 : Return New Col(&H6D, 8)
            Case 3 : Return New Col(&HE7, -1)
            Case 4 : Return New Col(&HA5, -1)
            Case Else : Return New Col(&H26, If(big, 8, 4))
        End Select
    End Function

    ' A value converted to its column's type, as TYPE_VARBYTE (or PLP for max columns).
    Sub WriteValue(t As Tokens, c As Col, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        If c.Type = &HE7 OrElse c.Type = &HA5 Then
            Dim b = If(isNull, Nothing, If(c.Type = &HE7, Encoding.Unicode.GetBytes(AsString(v)), AsBytes(v)))
            If c.Size < 0 Then
                t.Plp(b)
            ElseIf b Is Nothing Then
                t.Write(CUShort(&HFFFF))
            Else
                t.Write(CUShort(b.Length)) : t.Write(b)
            End If
        ElseIf isNull Then
            t.Write(CByte(0))
        Else
            Dim b = FixedValue(c, v)
            t.Write(CByte(b.Length)) : t.Write(b)
        End If
    End Sub

    Function FixedValue(c As Col, v As Object) As Byte()
        Select Case c.Type
            Case &H26
                Dim n = CLng(Decimal.Truncate(AsDecimal(v)))
                Select Case c.Size
                    Case 1 : Return {CByte(n)}
                    Case 2 : Return BitConverter.GetBytes(CShort(n))
                    Case 4 : Return BitConverter.GetBytes(CInt(n))
                    Case Else : Return BitConverter.GetBytes(n)
                End Select
            Case &H68
                Dim flag As Boolean
                If Not (TypeOf v Is String AndAlso Boolean.TryParse(CStr(v), flag)) Then flag = AsDecimal(v) <> 0
                Return {CByte(If(flag, 1, 0))}
            Case &H6D
                Dim d = Convert.ToDouble(v, Inv)
                Return If(c.Size = 4, BitConverter.GetBytes(CSng(d)), BitConverter.GetBytes(d))
            Case &H6A ' sign byte, then the value times 10^scale as a 16-byte unsigned integer
                Dim d = AsDecimal(v), b(16) As Byte, written As Integer
                Dim digits = Decimal.Round(Math.Abs(d), Math.Min(CInt(c.Scale), 28)).ToString("F" & c.Scale, Inv).Replace(".", "")
                b(0) = CByte(If(d < 0, 0, 1))
                Numerics.BigInteger.Parse(digits).TryWriteBytes(b.AsSpan(1), written, isUnsigned:=True)
                Return b
            Case &H6F ' days since 1900-01-01, then 1/300 s since midnight
                Dim d = AsDateTime(v)
                Dim days = (d.Date - New DateTime(1900, 1, 1)).Days, ticks = CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                Return BitConverter.GetBytes(days).Concat(BitConverter.GetBytes(ticks)).ToArray()
            Case Else ' uniqueidentifier
                Dim b = TryCast(v, Byte())
                Return If(b IsNot Nothing AndAlso b.Length = 16, b, Guid.Parse(AsString(v)).ToByteArray())
        End Select
    End Function

    Function AsDecimal(v As Object) As Decimal
        If TypeOf v Is String Then Return Decimal.Parse(CStr(v), NumberStyles.Float, Inv)
        If TypeOf v Is Double Then Return CDec(CDbl(v))
        Return Convert.ToDecimal(v, Inv)
    End Function

    Function AsString(v As Object) As String
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
        Return Convert.ToString(v, Inv)
    End Function

    Function AsBytes(v As Object) As Byte()
        Return If(TryCast(v, Byte()), Encoding.UTF8.GetBytes(AsString(v)))
    End Function

    ' Text in any common format (ISO, or .NET's invariant "12/31/2024 00:00:00"); like SQL Server, a
    ' time alone falls on 1900-01-01 and a number counts days since then.
    Function AsDateTime(v As Object) As DateTime
        Dim base As New DateTime(1900, 1, 1), d As DateTime
        If Not TypeOf v Is String Then Return base.AddDays(Convert.ToDouble(v, Inv))
        Const Styles = DateTimeStyles.AllowWhiteSpaces Or DateTimeStyles.RoundtripKind Or DateTimeStyles.NoCurrentDateDefault
        If Not DateTime.TryParse(CStr(v), Inv, Styles, d) Then d = DateTime.Parse(CStr(v), CultureInfo.CurrentCulture, Styles)
        Return If(d.Year = 1, base.Add(d.TimeOfDay), d)
    End Function
#End Region
End Module
