Imports Objects

Public Class _membership
#If deploy = "sqlserver" Then
    ''' <summary>
    ''' Returns one item per matching row combination, so a membership with several end dates or
    ''' scale rows yields several items.
    ''' </summary>
    Public Shared Function GetAll(info As ItemDto) As List(Of Item)
        ' An Employeeid of zero or less drops the value filter and reads every employee. Inner
        ' joins skip memberships lacking a type, a type name in the user's language, or a start
        ' date. Without a scale relation, the amount is looked up on the membership record itself
        ' and the base is 0. A missing end date becomes the last day of the current month.
        Dim query = From e In _data.ds.Tables("Relation").Select("object=" & _data._structure.Structure.Identity & " and field=" & _data._structure.cluster.identity.employee & If(info.Employeeid > 0, " and value=" & info.Employeeid, Nothing))
                    Join r In _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.membership) On e("value") Equals r("object")
                    Join a In _data.ds.Tables("Relation").Select("field=" & _data._structure.field.generic.type) On r("value") Equals a("Object")
                    Join an In _data.ds.Tables("ShortText").Select("Field=" & _data.User.Language) On a("value") Equals an("object")
                    Join ds In _data.ds.Tables("Date").Select("Field=" & _data._structure.field.chrono.DateStart) On r("value") Equals ds("object")
                    Group Join de In _data.ds.Tables("Date").Select("Field=" & _data._structure.field.chrono.DateEnd) On r("value") Equals de("object") Into ge = Group
                    From ged In ge.DefaultIfEmpty
                    Group Join x In _data.ds.Tables("Relation").Select("field=" & _data._structure.field.generic.Scale) On r("value") Equals x("object") Into gx = Group
                    From gxd In gx.DefaultIfEmpty
                    Group Join xv In _data.ds.Tables("Decimal").AsEnumerable On If(IsNothing(gxd), r("value"), gxd("value")) Equals xv("object") Into gm = Group
                    From gmd In gm.DefaultIfEmpty
                    Group Join xb In _data.ds.Tables("Relation").Select("field=" & _data._structure.field.generic.type) On If(IsNothing(gxd), Nothing, gxd("value")) Equals xb("object") Into gb = Group
                    From gbd In gb.DefaultIfEmpty
                    Group Join xn In _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.identif.name) On If(IsNothing(gxd), Nothing, gxd("value")) Equals xn("object") Into gn = Group
                    From gnd In gn.DefaultIfEmpty
                    Select New Item With {.id = a("value"), .Employeeid = e("value"), .Name = an("value"), .Base = If(IsNothing(gbd), 0, gbd("value")), .Value = If(IsNothing(gbd) OrElse IsNothing(gmd), 0, gmd("value")), .Amount = If(IsNothing(gmd), 0, gmd("value")), .DateStart = ds("value"), .DateEnd = If(IsNothing(ged), _date.LastDayofMonth(Today), ged("value"))}
        Return query.ToList
    End Function
    Public Shared Function AsTable(info As ItemDto) As DataTable
        ' Produces one row per employee, with that employee's items kept in Leafs.
        Return (From r In GetAll(info)
                Group By key = r.Employeeid Into c = Group
                Select key, Leafs = (From g In c).ToList).CopyToDataTable
    End Function
#Else
#End If
End Class
