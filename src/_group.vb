' Gathers the ids reached from an object through the Relation tables, recursing through each id it
' finds. Offsprings follows only the Group and Child rows of ds. AllOffsprings follows every row
' of both ds and dss and shares one visited set through the recursion.
Imports System.Reflection
Imports System.Data
Imports SQLDataProvider._data

Public Module _group
    Public Function Offsprings(_objectid As Integer, Optional AccountsOnly As Boolean = True) As List(Of Integer)

        Dim groups As New List(Of Integer)
        Dim ar As DataRow()

        ar = ds.Tables("Relation").Select("Object = " & _objectid & " And Field = " & _structure.element.Group)
        Dim lg = ar.Select(Function(r) CInt(r("value"))).ToList

        ' Groups are expanded first and Child values follow. For example, object 1 with group 2
        ' (which has child 5) and child 3 gives 5, 3, or 5, 2, 3 when AccountsOnly is False.
        For Each x In lg
            ' Nested calls pass True, so only direct groups are ever added.
            groups.AddRange(Offsprings(x, True))
            If Not AccountsOnly Then
                groups.Add(x)
            End If
        Next

        ar = ds.Tables("Relation").Select("Object = " & _objectid & " And Field = " & _structure.element.Child)
        groups.AddRange(ar.Select(Function(r) CInt(r("value"))).ToList)

        Return groups

    End Function

    Public Function AllOffsprings(_objectid As Integer, Optional AccountsOnly As Boolean = True, Optional seen As HashSet(Of Integer) = Nothing) As List(Of Integer)

        Dim groups As New List(Of Integer)
        ' An object reached again, as in a cycle of relations, is not walked twice.
        If seen Is Nothing Then seen = New HashSet(Of Integer)
        If Not seen.Add(_objectid) Then Return groups

        For Each x In New List(Of DataTable) From {
            ds.Tables("Relation"),
            dss.Tables("Relation")
            }

            Dim ar As DataRow() = x.Select("Object = " & _objectid)
            Dim lg = ar.Select(Function(r) CInt(r("value"))).ToList
            groups.AddRange(lg)
            For Each g In lg
                groups.AddRange(AllOffsprings(g, True, seen))
                If Not AccountsOnly Then
                    groups.Add(g)
                End If
            Next
        Next

        Return groups

    End Function

End Module
