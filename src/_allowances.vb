Imports Objects
''' <summary>
''' Builds allowance lines for welfare records from the shared dataset tables, then regroups them by
''' welfare id.
''' </summary>
Public Class _allowances
   Public Shared Function GetAll(info As ContractDto) As List(Of Objects.Welfare)
       ' Inner joins keep a welfare row only when it has an allowance relation, a short text in
       ' the user's language and a document details relation. A scale relation is optional:
       ' without one, the decimal and relation lookups use the allowance value as their key, and
       ' the name gets no " - " suffix. Value stays 0 unless both lookups match. Each matching
       ' combination gives its own Welfare, so two scales give two entries.
       Dim model =
           ( _
               From w In _data.ds.Tables("Relation").Select("field=" & _data._structure.field.employment.welfare) _
               Join a In _data.ds.Tables("Relation").Select("field=" & _data._structure.Field.Employment.Allowance) On w("value") Equals a("object") _
               Join s In _data.ds.Tables("ShortText").Select("Field=" & _data.User.Language) On a("value") Equals s("object") _
               Join d In _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.details) On w("object") Equals d("value") _
               Group Join x In _data.ds.Tables("Relation").Select("field=" & _data._structure.field.generic.Scale) On w("value") Equals x("object") Into y = Group _
               From l In y.DefaultIfEmpty() _
               Group Join dd In _data.ds.Tables("Decimal") On If(IsNothing(l), a("value"), l("value")) Equals dd("object") Into dg = Group _
               From dv In dg.DefaultIfEmpty() _
               Group Join t In _data.ds.Tables("Relation") On If(IsNothing(l), a("value"), l("value")) Equals t("object") Into tg = Group _
               From g In tg.DefaultIfEmpty() _
               Group Join p In _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.identif.name) On If(IsNothing(l), Nothing, l("value")) Equals p("object") Into q = Group _
               From c In q.DefaultIfEmpty() _
               Select New Welfare With {.id = w("object"), .Allowances = New Allowances With {.id = w("value"), .Account = New Identity With {.id = a("value")}, .Name = s("value") & If(IsNothing(c), Nothing, " - " & c("value")), .Value = If(IsNothing(g) OrElse IsNothing(dv), 0, dv("value")), .Base = If(IsNothing(g), 0, g("value")), .Amount = If(IsNothing(dv), 0, dv("value"))}}
           )
       Return model.ToList
   End Function
   Public Shared Function AsTable(info As ContractDto) As DataTable
       Dim model = GetAll(info)
       ' Yields one row per distinct welfare id, holding the list of that id's allowances.
       Return (From r In model Group By key = r.id Into o = Group Select key, Leafs = o.Select(Function(g) g.Allowances).ToList()).CopyToDataTable()
   End Function
End Class
