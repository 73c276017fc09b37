Imports Objects
Public Class _arrears

    ''' <summary>
    ''' Builds one Arrears per joined chain: employee relation, arrears document, account, name in
    ''' the user's language, start time and end time; the inner joins drop any document missing one
    ''' of these links.
    ''' </summary>
    Public Shared Function GetAll(info As ItemDto) As List(Of Arrears)
        ' When Employeeid is zero or less, the If yields Nothing, which concatenates as an empty
        ' string, so every employee of this structure identity is matched.
        Dim dra = _data.ds.Tables("Relation").Select("object=" & _data._structure.Structure.Identity & " and field=" & _data._structure.cluster.identity.employee & If(info.Employeeid > 0, " and value=" & info.Employeeid, Nothing))
        Dim drc = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.arrears)
        ' The employee relation's value is the arrears document's object id.
        Dim ttl_table = From e In dra Join r In drc On e.Item("value") Equals r.Item("object")
        Dim drc2 = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.identif.account)
        Dim ttl_table2 = From b In ttl_table Join a In drc2 On b.r.Item("value") Equals a.Item("Object")

        Dim shortText = _data.ds.Tables("ShortText").Select("Field=" & _data.User.Language)
        Dim ttl_table3 = From a In ttl_table2 Join an In shortText On a.a.Item("value") Equals an.Item("object")

        Dim starts = _data.ds.Tables("Time").Select("Field=" & _data._structure.field.chrono.DateStart)
        Dim ttl_table4 = From a In ttl_table3 Join ds In starts On a.a.b.r.Item("value") Equals ds.Item("object")

        Dim ends = _data.ds.Tables("Time").Select("Field=" & _data._structure.field.chrono.DateEnd)

        ' In the nested join pairs, a.a.a.b.r is the document row and a.a.a.b.e the employee row;
        ' several start or end rows per document produce repeated entries.
        Return (From a In ttl_table4 Join de In ends On a.a.a.b.r.Item("value") Equals de.Item("object")
                Select New Arrears With {.id = a.a.a.b.r.Item("value"), .Employeeid = a.a.a.b.e.Item("value"), .Name = a.a.an.Item("value"), .DateStart = a.ds.Item("value"), .DateEnd = de.Item("value")}).ToList
    End Function

    Public Shared Function AsTable(info As ItemDto) As DataTable
        Dim tb = GetAll(info)
        ' Groups the Arrears by Employeeid, so each key carries its list of arrears as Leafs.
        Dim ttl = From r In tb
                  Group By [key] = r.Employeeid Into c = Group
                  Select New With {.key = [key], .Leafs = (From g In c Select g).ToList}

        Return ttl.CopyToDataTable
    End Function

End Class
