Imports System.Reflection

''' <summary>
''' Loads a sequence of objects into a DataTable: one column per public property and field of T,
''' in declaration order, or a single Value column when T is a primitive or a string.
''' </summary>
Public Class ObjectShredder(Of T)
    ''' <summary>
    ''' Field tokens are all lower than property tokens, so every field column comes before every
    ''' property column.
    ''' </summary>
    Private ReadOnly _members As List(Of MemberInfo)
    ''' <summary>
    ''' Decimal and Date are named explicitly because IsPrimitive is False for them.
    ''' </summary>
    Private ReadOnly _scalar As Boolean = GetType(T).IsPrimitive OrElse GetType(T) Is GetType(String) OrElse GetType(T) Is GetType(Decimal) OrElse GetType(T) Is GetType(Date)

    Public Sub New()
        _members = GetType(T).GetMembers(BindingFlags.Public Or BindingFlags.Instance).
            Where(Function(m) TypeOf m Is PropertyInfo OrElse TypeOf m Is FieldInfo).
            OrderBy(Function(m) m.MetadataToken).ToList
    End Sub

    Public Function Shred(source As IEnumerable(Of T), table As DataTable, options As LoadOption?) As DataTable
        If table Is Nothing Then table = New DataTable(GetType(T).Name)
        Dim columns As New List(Of DataColumn)
        If _scalar Then
            ' An existing column of the same name is reused, otherwise one is added.
            columns.Add(If(table.Columns("Value"), table.Columns.Add("Value", GetType(T))))
        Else
            For Each m In _members
                Dim type As Type = If(TypeOf m Is PropertyInfo, CType(m, PropertyInfo).PropertyType, CType(m, FieldInfo).FieldType)
                ' DataColumn cannot hold Nullable, so an Integer? member gets an Integer column.
                columns.Add(If(table.Columns(m.Name), table.Columns.Add(m.Name, If(Nullable.GetUnderlyingType(type), type))))
            Next
        End If

        ' Notifications, index maintenance and constraints are suspended until EndLoadData.
        table.BeginLoadData()
        For Each item In source
            ' The array is sized to every column of the table, so columns not filled here stay
            ' Nothing. columns(i) pairs with _members(i) because both were built in the same
            ' order.
            Dim values(table.Columns.Count - 1) As Object
            For i = 0 To columns.Count - 1
                Dim value As Object = If(_scalar, CObj(item), GetMember(_members(i), item))
                ' Nothing is stored as DBNull.
                values(columns(i).Ordinal) = If(value, DBNull.Value)
            Next
            ' A given LoadOption decides the row state; otherwise the row is loaded with its
            ' changes accepted. A row whose primary key already exists is updated rather than
            ' added.
            If options.HasValue Then
                table.LoadDataRow(values, options.Value)
            Else
                table.LoadDataRow(values, True)
            End If
        Next
        table.EndLoadData()
        Return table
    End Function

    Private Shared Function GetMember(m As MemberInfo, item As T) As Object
        If TypeOf m Is PropertyInfo Then Return CType(m, PropertyInfo).GetValue(item)
        Return CType(m, FieldInfo).GetValue(item)
    End Function
End Class
