Imports Objects
Imports Microsoft.VisualBasic
Imports System.Text.Json
Imports SQLDataProvider._data
Imports SQLDataProvider.CustomLINQtoDataSetMethods

Partial Public Class _contract

    ''' <summary>
    ''' Contracts are the documents that _document.Getdoc finds for the employee (all employees for
    ''' an Employeeid of zero), less those of the employees in info.Terminated. The salary, the
    ''' work schedule ("Name.Group" of a WorkShedule setting) and the allowances come from the
    ''' contract's details object, the branch from its company relation.
    ''' </summary>
    Public Shared Function GetAll(ByVal info As ContractDto) As List(Of Contract)
        Dim allowances = _allowances.AsTable(info)
        Dim names = ds.Tables("ShortText").Select("Field=" & _structure.field.identif.name)
        Dim q = From d In _document.Getdoc(info.Employeeid).AsEnumerable
                Where IsNothing(info.Terminated) OrElse Not info.Terminated.Contains(CInt(d("Employeeid")))
                Join n In names On d("Documentid") Equals n("object")
                Group Join dt In ds.Tables("Relation").Select("field=" & _structure.field.document.details) On d("Documentid") Equals dt("object") Into gd = Group
                From gdd In gd.DefaultIfEmpty
                Let details = If(IsNothing(gdd), Nothing, gdd("value"))
                Group Join s In ds.Tables("Decimal").Select("field=" & _structure.field.employment.salary) On details Equals s("object") Into gs = Group
                From gsd In gs.DefaultIfEmpty
                Group Join w In ds.Tables("ShortText").Select("field=" & _structure.field.identif.setup) On details Equals w("object") Into gw = Group
                From gwd In gw.DefaultIfEmpty
                Group Join a In allowances.AsEnumerable On details Equals a("key") Into ga = Group
                From gad In ga.DefaultIfEmpty
                Group Join b In ds.Tables("Relation").Select("field=" & _structure.field.identif.company) On d("Documentid") Equals b("object") Into gb = Group
                From gbd In gb.DefaultIfEmpty
                Group Join bn In names On If(IsNothing(gbd), Nothing, gbd("value")) Equals bn("object") Into gn = Group
                From gnd In gn.DefaultIfEmpty
                Select New Contract With {
                    .id = d("Documentid"),
                    .Name = n("value"),
                    .Employee = New Employee With {.id = d("Employeeid")},
                    .Salary = If(IsNothing(gsd), 0, gsd("value")),
                    .WorkShedule = If(IsNothing(gwd), Nothing, gwd("value")),
                    .Allowances = If(IsNothing(gad), Nothing, gad(1)),
                    .Branch = If(IsNothing(gbd), Nothing, New Identity With {.id = gbd("value"), .Name = If(IsNothing(gnd), Nothing, gnd("value"))})
                }
        Return q.ToList
    End Function

    Public Shared Function AsTable(info) As DataTable
        Dim t = _contract.GetAll(info)
        ' Nothing entries are dropped first because r.Employee.id would fail on them; each
        ' employee id becomes one row listing its contracts.
        Dim q = From r In t Where Not IsNothing(r) Group By key = r.Employee.id Into c = Group Select key, Leafs = (From g In c Select g).ToList
        Return CopyToDataTable(q)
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
