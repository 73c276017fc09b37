' Builds a list of employees from relation and short-text tables in a shared dataset, each with
' its name, account, company and optional detail data. The Info bit flags choose which detail
' tables are built: person, contract, dossier, loan, membership, overtime, and a list of
' terminated ids. A detail table that is not built stays an empty DataTable, so its left join
' matches nothing and that property stays Nothing. After the joins, employees that lack a dossier
' match, or a contract match, may be dropped.
Imports System.Data.SqlClient
Imports Objects

Public Class _employee
    Public Shared Function GetAll(info As EmployeeDto) As List(Of Employee)
        ' Exit Function without a value returns Nothing to the caller rather than an empty list.
        If IsNothing(_data.User.License) Then Exit Function
        'begin query

        'Person
        Dim dt_pe As New DataTable
        ' Bit 1 selects person data; for example Info = 3 (1 + 2) builds the person and contract
        ' tables and leaves the rest empty.
        If (info.Info And 1) <> 0 Then dt_pe = _person.AsTable(info.Person)

        'Contract
        Dim ex_list As New List(Of Integer)
        ' Bit 64 reads info.Contract.Period.DateEnd, so Contract must be set whenever this bit is
        ' on, even if bit 2 is off.
        If (info.Info And 64) <> 0 Then
            ex_list = _dossier.TerminatedList(info.Contract.Period.DateEnd)
        End If
        Dim dt_co As New DataTable
        ' Bit 2 builds the contract table only when a Contract filter is supplied; otherwise no
        ' contract data is added.
        If (info.Info And 2) <> 0 Then
            If Not IsNothing(info.Contract) Then
                ' The contract query gets the same employee id and terminated list as the main
                ' query, so its rows line up with the employees being returned.
                info.Contract.Employeeid = info.Employeeid
                info.Contract.Terminated = ex_list
                dt_co = _contract.AsTable(info.Contract)
            End If
        End If

        'Dossier
        Dim dt_do As New DataTable
        If (info.Info And 4) <> 0 Then
            If Not IsNothing(info.Dossier) Then
                info.Dossier.Employeeid = info.Employeeid
                dt_do = _dossier.AsTable(info.Dossier)
            End If
        End If

        'Loan
        Dim dt_lo As New DataTable
        If (info.Info And 8) <> 0 Then
            ' Unlike membership and overtime, the loan filter's employee id is only overwritten
            ' when a positive id was requested.
            If info.Employeeid > 0 Then info.Loan.Employeeid = info.Employeeid
            dt_lo = _loan.AsTable(info.Loan)
        End If

        'Membership
        Dim dt_me As New DataTable
        ' Bits 16 and 32 use Membership and Arrears without a Nothing check, so those must be set
        ' when their bits are on.
        If (info.Info And 16) <> 0 Then
            info.Membership.Employeeid = info.Employeeid
            dt_me = _membership.AsTable(info.Membership)
        End If

        'Overtime
        Dim dt_ot As New DataTable
        ' Bit 32 reads the arrears table, and its rows end up in each employee's Overtime
        ' property.
        If (info.Info And 32) <> 0 Then
            info.Arrears.Employeeid = info.Employeeid
            dt_ot = _arrears.AsTable(info.Arrears)
        End If
        '_______Start Query

        Dim query = (From r In _data.ds.Tables("Relation").Select("object=" & _data._structure.structure.identity & " and field=" & _data._structure.cluster.identity.employee & If(info.Employeeid > 0, " and value=" & info.Employeeid, Nothing))
                     Where Not ex_list.Contains(CInt(r("value")))
                     Join s In _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.identif.name) On r("value") Equals s("object")
                     Join a In _data.ds.Tables("Relation").Select("Field=" & _data._structure.field.identif.account) On r("value") Equals a("object")
                     Join an In _data.ds.Tables("ShortText").Select("Field=" & _data.User.Language) On a("value") Equals an("object")
                     Join c In _data.ds.Tables("Relation").Select("Field=" & _data._structure.field.identif.company & If(info.Companyid > 0, " and value=" & info.Companyid, Nothing)) On r("value") Equals c("object")
                     Join company In _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.identif.name) On c("value") Equals company("object")
                     Group Join person In dt_pe.AsEnumerable On r("value") Equals person("key") Into gp = Group
                     From gpd In gp.DefaultIfEmpty
                     Group Join contract In dt_co.AsEnumerable On r("value") Equals contract("key") Into gc = Group
                     From gcd In gc.DefaultIfEmpty
                     Group Join dossier In dt_do.AsEnumerable On r("value") Equals dossier("key") Into gd = Group
                     From gdd In gd.DefaultIfEmpty
                     Group Join loan In dt_lo.AsEnumerable On r("value") Equals loan("key") Into gl = Group
                     From gld In gl.DefaultIfEmpty
                     Group Join membership In dt_me.AsEnumerable On r("value") Equals membership("key") Into gm = Group
                     From gmd In gm.DefaultIfEmpty
                     Group Join arrears In dt_ot.AsEnumerable On r("value") Equals arrears("key") Into ga = Group
                     From gad In ga.DefaultIfEmpty
                     Select New Employee With {
                         .id = r("value"),
                         .Account = New Identity With {.id = a("value"), .Name = an("value")},
                         .Name = s("value"),
                         .Person = If(IsNothing(gpd), Nothing, gpd(1)(0)),
                         .Contract = If(IsNothing(gcd), Nothing, gcd(1)),
                         .Dossier = If(IsNothing(gdd), Nothing, gdd(1)),
                         .Loan = If(IsNothing(gld), Nothing, gld(1)),
                         .Membership = If(IsNothing(gmd), Nothing, gmd(1)),
                         .Overtime = If(IsNothing(gad), Nothing, gad(1)),
                         .Company = New Company With {.id = c("value"), .Name = company("value")}
                     }).ToList

        ' Each detail table joins on its "key" column against the employee id. The dossier filter
        ' takes precedence: when it has rows, only the dossier condition applies and the contract
        ' filter is skipped.
        If dt_do.Rows.Count > 0 Then
            Return query.Where(Function(x) Not IsNothing(x.Dossier)).ToList
        Else
            If dt_co.Rows.Count > 0 Then
                ' This keeps employees whose left join found a contract row.
                Return query.Where(Function(x) Not IsNothing(x.Contract)).Where(Function(y) Not IsNothing(y.Contract.Where(Function(z) Not IsNothing(z.Branch)))).Where(Function(x) Not IsNothing(x.Contract)).ToList
            Else
                ' An empty dossier or contract table filters nothing, so all joined employees are
                ' returned, even when those bits were set.
                Return query
            End If

        End If
    End Function
End Class
