' Provides SQL Server helpers that share the module-level connection `cn`, along with loaders that
' turn CSV files and string resources into DataTables, LINQ extensions that copy sequences into a
' DataTable, and a pivot routine. Each database helper first calls DbConnection to rebuild the
' connection string from the current user's token claims. It then opens `cn` if it is closed, runs
' one command and closes `cn` again, so no call leaves the connection open for the next.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Xml.Linq


Module DataAccess

    ''' <summary>
    ''' `cn` is closed first because SqlConnection refuses a new ConnectionString while it is open.
    ''' A missing or empty Password claim selects Windows integrated security; any other value
    ''' selects a SQL login with that password.
    ''' </summary>
    Public Sub DbConnection()
        cn.Close
        Dim server = GetClaimValue(_data.User.Token, "Server")
        Dim db = GetClaimValue(_data.User.Token, "DataBase")
        Dim pwd = GetClaimValue(_data.User.Token, "Password")
        Dim security As String
        If IsNothing(pwd) Or pwd = String.Empty Then
            security = "Integrated Security=True"
        Else
            security = "User Id=sa;Password=" & pwd
        End If
        cn.ConnectionString = "Data Source=" & server & ";Initial Catalog=" & db & ";" & security
    End Sub

    ''' <summary>
    ''' FillSchema runs before Fill so that column types, constraints and the primary key are copied
    ''' into the table before the rows are loaded.
    ''' </summary>
    Public Function FoxTable(qtxt As String) As DataTable

        Dim table As New DataTable
        Dim adap As SqlDataAdapter

        DbConnection()

        If cn.State = ConnectionState.Closed Then
            cn.Open()

        End If

        adap = New SqlDataAdapter(qtxt, cn)


        adap.FillSchema(table, SchemaType.Source)
        adap.Fill(table)

        cn.Close()
        Return table

    End Function
#Region "Database Commands"
    ''' <summary>
    ''' Returns the first column of the first row that ExecuteScalar reads, or Nothing when the
    ''' query yields no rows.
    ''' </summary>
    Public Function ReadData(qtxt As String)

        DbConnection()

        If cn.ConnectionString Is String.Empty Then Return Nothing

        If cn.State = ConnectionState.Closed Then
            cn.Open()
        End If
        Dim comm As SqlCommand
        comm = New SqlCommand(qtxt, cn)
        Dim str = comm.ExecuteScalar()
        cn.Close()

        Return str

    End Function
    ''' <summary>
    ''' A failed open is written to the console and returns Nothing instead of throwing, so callers
    ''' must check for Nothing before using the list.
    ''' </summary>
    Public Function ReadTable(qtxt As String)

        DbConnection()
        If cn.State = ConnectionState.Closed Then
            If cn.ConnectionString = String.Empty Then
                Return Nothing
            Else
                Try
                    cn.Open()
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                    Return Nothing
                End Try
            End If
        End If
        If cn.State = ConnectionState.Closed Then
            cn.Open()
        End If

        Dim comm As SqlCommand
        comm = New SqlCommand(qtxt, cn)
        Dim rd As SqlDataReader
        rd = comm.ExecuteReader()

        ' Each row becomes a Hashtable keyed by column ordinal, not by name. For example, `SELECT
        ' id, name` gives {0: id, 1: name} per row, and NULL columns hold DBNull.Value.
        Dim result = New List(Of Collections.Hashtable)
        While rd.Read()
            Dim hs = New Collections.Hashtable()
            For i = 0 To rd.FieldCount - 1
                hs.Add(i, rd.GetValue(i))
            Next
            result.Add(hs)
        End While
        cn.Close()
        Return result
    End Function
    ''' <summary>
    ''' Errors from the statement are shown in a message box rather than raised, and the connection
    ''' is still closed afterwards.
    ''' </summary>
    Sub WriteDB(qtxt As String, Optional Parameter As String = Nothing)
        ' Declared as Object, so the parameter call below is resolved late, at run time.
        Dim comm As Object

        DbConnection()

        If cn.State = ConnectionState.Closed Then
            cn.Open()
        End If
        ' Every "?" is turned into "@", because the start of 1 and count of -1 mean all
        ' occurrences. For example, "UPDATE t SET a=?" becomes "UPDATE t SET a=@", matching the
        ' single parameter bound below under the name "@".
        qtxt = Replace(qtxt, "?", "@", 1, -1, CompareMethod.Binary)
        comm = New SqlCommand(qtxt, cn)
        If Parameter IsNot Nothing Then
            comm.Parameters.addwithvalue("@", Parameter)
        End If
        Try
            comm.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        cn.Close()
    End Sub

    ''' <summary>
    ''' Every column is created as a string column, named from the first line. That header line is
    ''' split on plain commas, so quoted header names containing commas are not kept whole.
    ''' </summary>
    Public Function ConvertCSVtoDataTable(ByVal sCsvFilePath As String) As DataTable
        Dim dt As New DataTable()

        ' Matches only commas followed by an even number of quotes up to the end of the line,
        ' which means commas outside quoted fields. For example, `1,"a,b",c` splits into `1`,
        ' `"a,b"` and `c`.
        Dim r As New Regex(",(?=(?:[^""]*""[^""]*"")*(?![^""]*""))")

        Using FSIN As New StreamReader(sCsvFilePath)
            Dim sHeaders() As String = FSIN.ReadLine().Split(","c)
            For Each sHeader As String In sHeaders
                dt.Columns.Add(sHeader)
            Next

            While Not FSIN.EndOfStream
                Dim sRow() As String = r.Split(FSIN.ReadLine())
                Dim dr As DataRow = dt.NewRow()
                ' A line with fewer fields than headers raises IndexOutOfRangeException, while any
                ' fields beyond the header count are ignored. All double quotes are removed, so
                ' `"a,b"` is stored as a,b.
                For columnCount As Integer = 0 To sHeaders.Length - 1
                    dr(columnCount) = sRow(columnCount).Replace("""", String.Empty)
                Next
                dt.Rows.Add(dr)
            End While
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Builds a three-column table (object, field, value) from the string resource whose name
    ''' equals Table.
    ''' </summary>
    Public Function ConvertToDataTable(Table As String) As Data.DataTable
        Dim C As New Data.DataTable(Table)
        Dim Lines() As String = My.Resources.ResourceManager.GetObject(Table).Split(vbNewLine)
        Dim Row As String()
        C.Columns.Add(New Data.DataColumn("object", Type.GetType("System.Int32")))
        C.Columns.Add(New Data.DataColumn("field", Type.GetType("System.Int32")))
        ' Only the ShortText resource keeps value as text; every other resource stores it as
        ' Int32.
        C.Columns.Add(New Data.DataColumn("value", If(Table = "ShortText", Type.GetType("System.String"), Type.GetType("System.Int32"))))
        For Each Line As String In Lines
            Row = Line.Split(","c)
            ' Lines that do not split into exactly three comma-separated parts, such as blank
            ' lines, are skipped. The string parts are converted by the DataTable to each column's
            ' type when assigned.
            If Row.Length = 3 Then
                Dim N As Data.DataRow = C.NewRow()
                For Each Column As Object In C.Columns
                    N.Item(Column.ordinal) = Row(Column.ordinal)
                Next
                C.Rows.Add(N)
            End If
        Next
        Return C
    End Function
#End Region
End Module

''' <summary>
''' Both overloads delegate to ObjectShredder(Of T).Shred. The single-argument form passes Nothing
''' for the target table and the load option.
''' </summary>
Public Module CustomLINQtoDataSetMethods
    <ExtensionAttribute()>
    Public Function CopyToDataTable(
     Of T)(
         ByVal source As IEnumerable(Of T)) _
         As DataTable
        Return New ObjectShredder(Of T)().Shred(source, Nothing, Nothing)
    End Function

    <ExtensionAttribute()>
    Public Function CopyToDataTable(
     Of T)(
         ByVal source As IEnumerable(Of T),
         ByVal table As DataTable,
         ByVal options As LoadOption?) _
         As DataTable
        Return New ObjectShredder(Of T)().Shred(source, table, options)
    End Function
End Module

Public Class Extensions

    Public Shared Function Pivot(SourceTable As DataTable, Cols() As String, PrimaryKeyColumn As String, PivotNameColumn As String, PivotValueColumn As String, PivotAction As PivotAction, Optional Sum As Boolean = False) As DataTable

        ' The Columns indexer returns Nothing for an unknown name, so any missing key, name or
        ' value column is caught here before any work is done.
        If IsNothing(SourceTable.Columns(PrimaryKeyColumn)) Or IsNothing(SourceTable.Columns(PivotNameColumn)) Or IsNothing(SourceTable.Columns(PivotValueColumn)) Then
            Throw New Exception("Columns specified in the parameters list are missing!")
        End If

        Dim TargetTable As New DataTable
        Dim sourceview As DataView = SourceTable.DefaultView

        ' sourceview is the source table's own DefaultView, so this sort stays on the caller's
        ' table. It also makes the later loop walk rows in pivot-name order, and the new columns
        ' are created in that alphabetical order.
        sourceview.Sort = PivotNameColumn

        Dim pkCols(0) As DataColumn

        Dim PkColType As Type = SourceTable.Columns(PrimaryKeyColumn).DataType
        TargetTable.Columns.Add(New DataColumn(PrimaryKeyColumn, PkColType))

        Dim TargetRow As DataRow
        For Each Col As String In Cols
            Dim colType As Type = SourceTable.Columns(Col).DataType
            TargetTable.Columns.Add(New DataColumn(Col, colType))
        Next

        For i As Integer = 0 To sourceview.Count - 1

            If Not TargetTable.Columns.Contains(sourceview(i).Row(PivotNameColumn).ToString) Then
                ' One column is added per distinct pivot name, typed like the value column. The
                ' target ends up as key, then Cols, then these pivot columns.
                TargetTable.Columns.Add(New DataColumn((sourceview(i).Row(PivotNameColumn).ToString), SourceTable.Columns(PivotValueColumn).DataType))
            End If
        Next

        pkCols(0) = TargetTable.Columns(0)

        ' The key column becomes the primary key so that Rows.Find can locate the row already
        ' built for a key.
        TargetTable.PrimaryKey = pkCols

        For i As Integer = 0 To SourceTable.DefaultView.Count - 1
            ' The first source row for a key creates the target row, and later rows with the same
            ' key are merged into it. For example, take (1,A,5), (1,A,3) and (1,B,2). Max gives
            ' A=5 and B=2, Sum gives A=8 and B=2, and Count gives A=2 and B=1.
            If TargetTable.Rows.Find(SourceTable.DefaultView(i)(PrimaryKeyColumn)) Is Nothing Then
                TargetRow = TargetTable.NewRow
                TargetRow(PrimaryKeyColumn) = SourceTable.DefaultView(i)(PrimaryKeyColumn)

                For Each Col As String In Cols
                    If Col.ToLower = "serial" Then
                        ' A serial of zero or less is replaced by _object.Serial of the row's key.
                        ' Positive serials are copied as they are.
                        If SourceTable.DefaultView(i)(Col) > 0 Then
                            TargetRow(Col) = SourceTable.DefaultView(i)(Col)
                        Else
                            TargetRow(Col) = _object.Serial(CInt(SourceTable.DefaultView(i)(PrimaryKeyColumn)))
                        End If
                    Else
                        TargetRow(Col) = SourceTable.DefaultView(i)(Col)
                    End If
                Next

                TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) = If(PivotAction = PivotAction.Count, 1, SourceTable.DefaultView(i)(PivotValueColumn))

                TargetTable.Rows.Add(TargetRow)
            Else

                TargetRow = TargetTable.Rows.Find(SourceTable.DefaultView(i)(PrimaryKeyColumn))

                ' A pivot cell still DBNull for this key is seeded: Count starts at 1, and the
                ' other actions take the value.
                If TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) Is DBNull.Value Then

                    Select Case PivotAction

                        Case PivotAction.Count
                            TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) = 1
                        Case Else
                            TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) = SourceTable.DefaultView(i)(PivotValueColumn)
                    End Select

                Else

                    Select Case PivotAction

                        Case PivotAction.Count
                            TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) = _
                              TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) + 1

                        Case PivotAction.Max
                            If SourceTable.DefaultView(i)(PivotValueColumn) > _
                             TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) Then _
                             TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) = _
                             SourceTable.DefaultView(i)(PivotValueColumn)

                        Case PivotAction.Min
                            If SourceTable.DefaultView(i)(PivotValueColumn) < _
                             TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) Then _
                             TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) = _
                             SourceTable.DefaultView(i)(PivotValueColumn)

                        Case PivotAction.Sum
                            TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) += _
                             SourceTable.DefaultView(i)(PivotValueColumn)

                        Case Else
                            TargetRow(SourceTable.DefaultView(i)(PivotNameColumn).ToString) = SourceTable.DefaultView(i)(PivotValueColumn)

                    End Select
                End If


            End If

        Next

        ' The Sum column is added last, so the loop bound Count - 2 leaves it out. The key column
        ' and the Cols columns are skipped by name, so only pivot columns are added up.
        If Sum Then
            TargetTable.Columns.Add(New DataColumn("Sum", SourceTable.Columns(PivotValueColumn).DataType))

            Dim rowsum As Decimal = 0
            For i As Integer = 0 To TargetTable.Rows.Count - 1
                rowsum = 0
                For l As Integer = 0 To TargetTable.Columns.Count - 2
                    If TargetTable.Columns(l).ColumnName = PrimaryKeyColumn Or TargetTable.Columns(l).ColumnName = "Sum" Or Cols.ToList.Contains(TargetTable.Columns(l).ColumnName) Then
                    Else
                        ' Empty pivot cells count as zero. The total is built in a Decimal and
                        ' then stored in the Sum column, which has the value column's type.
                        If TargetTable.Rows(i).Item(l) Is DBNull.Value Then
                            rowsum = rowsum + 0
                        Else
                            rowsum = rowsum + CType(TargetTable.Rows(i).Item(l), Double)
                        End If
                    End If
                Next
                TargetTable.Rows(i).Item("Sum") = rowsum
            Next
        End If

        Return TargetTable

    End Function

    ''' <summary>
    ''' The members start at 1, so 0 is not a defined PivotAction.
    ''' </summary>
    Enum PivotAction
        Sum = 1
        Min = 2
        Max = 3
        Count = 4
    End Enum

End Class
