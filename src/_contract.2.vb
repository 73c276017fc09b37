Imports SQLDataProvider._data
Imports Objects
Imports SQLDataProvider.CustomLINQtoDataSetMethods

Partial Public Class _contract

    Public Shared Function AsTable(info) As DataTable
        Dim t = _contract.GetAll(info)
        ' Nothing entries are dropped first because r.Employee.id would fail on them; each
        ' employee id becomes one row listing its contracts.
        Dim q = From r In t Where Not IsNothing(r) Group By key = r.Employee.id Into c = Group Select key, Leafs = (From g In c Select g).ToList
        Dim v = CopyToDataTable(q)
        Return v
    End Function


    Public Shared Function Rename()
        Dim objs = ds.Tables("Relation").Select("object=" & _structure.Structure.Document & " and field=" & _structure.cluster.document.contracts)
        Dim flds = ds.Tables("Relation").Select("field=" & _structure.field.document.contract)
        Dim q = From r In objs Join e In flds On r("value") Equals e("value")
        Dim conts = ds.Tables("ShortText").Select("Field=" & _structure.field.identif.name)
        ' No deduplication: a name repeats once per matching relation pair.
        Dim v = From a In q Join en In conts On a.e("value") Equals en("object") Select en("value")
        Return v.ToList
    End Function
End Class
