Imports SQLDataProvider
Imports Objects

''' <summary>
''' Employees, contracts, dossiers, loans, memberships and arrears of 30-employees.sql.
''' </summary>
Public Class EmployeeTests
    ''' <summary>
    ''' Shared June 2024 period, used for the payroll-style queries.
    ''' </summary>
    Private Shared ReadOnly June As New PeriodDto With {.DateStart = #6/1/2024#, .DateEnd = #6/30/2024#}

    ''' <summary>
    ''' Keeps only ids from 30000 to 39999, so rows from other seeds do not count. The provider's
    ''' order is kept, not sorted, so assertions depend on it.
    ''' </summary>
    Private Shared Function Ids(list As List(Of Employee)) As Integer()
        Return list.Select(Function(e) e.id).Where(Function(id) id >= 30000 AndAlso id < 40000).ToArray
    End Function

    <Fact>
    Public Sub EmployeesCarryTheSectionsOfTheirInfoBits()
        SignIn()
        ' Info 63 sets the six section bits. LoanInfo 1 also loads the repayments that a later
        ' assertion counts.
        Dim john = Provider.Employees(New EmployeeDto With {.Employeeid = 30001, .Info = 63, .Loan = New LoanDto With {.LoanInfo = 1}}).Single
        Assert.Equal({"John Mwita", "Accountant", "Acme Ltd", "John Mwita"}, {john.Name, john.Account.Name, john.Company.Name, john.Person.Name})
        Dim c = john.Contract.Single
        Assert.Equal({30101D, 1200000D}, {c.id, c.Salary})
        Assert.Equal({"Office.Standard", "Acme Ltd"}, {c.WorkShedule, c.Branch.Name})
        Assert.Equal({"Housing allowance - 10% of salary", "Transport allowance"}, c.Allowances.Select(Function(a) a.Name))
        ' The housing allowance has rate 0.1 on base 5142. The transport allowance has no rate and
        ' a fixed amount of 50000.
        Assert.Equal({0.1D, 5142D, 0D, 50000D}, {c.Allowances(0).Value, c.Allowances(0).Base, c.Allowances(1).Value, c.Allowances(1).Amount})
        ' An allowance whose scale has a base but no rate gives no rate and no amount; a scale's
        ' label in another language adds no allowance.
        _data.Insert.Memory.Value(30403, 5151, 30502, "Relation")
        ' These rows go into memory only and are removed in Finally, so the other tests see the
        ' seed unchanged.
        _data.Insert.Memory.Value(30502, 5152, 5142, "Relation")
        _data.Insert.Memory.Value(30501, 51, "10% vom Gehalt", "ShortText")
        Try
            Dim scaled = Provider.Employees(New EmployeeDto With {.Employeeid = 30002, .Info = 2}).Single.Contract.Single.Allowances.Single
            Assert.Equal({5142D, 0D, 0D}, {scaled.Base, scaled.Value, scaled.Amount})
            ' John still has exactly two allowances after the foreign-language label is added.
            Assert.Equal(2, Provider.Employees(New EmployeeDto With {.Employeeid = 30001, .Info = 2}).Single.Contract.Single.Allowances.Count)
        Finally
            _data.Edit.Memory.Delete(30403, 5151, 30502, "Relation")
            _data.Edit.Memory.Delete(30502, 5152, 5142, "Relation")
            ' Passing Nothing as the value removes the ShortText row inserted above.
            _data.Edit.Memory.Delete(30501, 51, Nothing, "ShortText")
        End Try
        Assert.Equal("Employment contract", john.Dossier.Single.Account.Name)
        Assert.Equal(2, john.Loan.Single.Repayments.Count)
        Assert.Equal("Trade union", john.Membership.Single.Name)
        ' Overtime entries come in id order.
        Assert.Equal({30801, 30802}, john.Overtime.Select(Function(o) o.id))

        Dim bare = Provider.Employees(New EmployeeDto With {.Info = 0})
        Assert.Equal({30001, 30002, 30003}, Ids(bare))
        ' With Info 0 no section is read, and each section stays Nothing rather than empty.
        Assert.All(bare, Sub(e) Assert.True(e.Person Is Nothing AndAlso e.Contract Is Nothing AndAlso e.Loan Is Nothing AndAlso e.Overtime Is Nothing))
        ' The company filter alone leaves only the employee of company 100021.
        Assert.Equal({30003}, Ids(Provider.Employees(New EmployeeDto With {.Companyid = 100021})))
        ' An unknown id gives an empty list, not Nothing.
        Assert.Empty(Provider.Employees(New EmployeeDto With {.Employeeid = 99999, .Info = 63}))
    End Sub

    <Fact>
    Public Sub TerminatedStaffAreLeftOutByThePeriodEnd()
        SignIn()
        ' As _payroll sends it: contract, loan, membership, arrears and bit 64.
        Dim info As New EmployeeDto With {.Info = 122, .Contract = New ContractDto With {.ContractInfo = 28, .Period = June}, .Loan = New LoanDto With {.LoanInfo = 1}}
        Dim staff = Provider.Employees(info)
        ' 30003 was terminated on 2024-05-31, on or before June's end, so it is left out.
        Assert.Equal({30001, 30002}, Ids(staff))
        Dim may = New ContractDto With {.Period = New PeriodDto With {.DateStart = #5/1/2024#, .DateEnd = #5/30/2024#}}
        ' The May period ends on the 30th, before that termination date, so 30003 is still listed.
        Assert.Equal({30001, 30002, 30003}, Ids(Provider.Employees(New EmployeeDto With {.Info = 64, .Contract = may})))
        ' Terminated maps employee id to termination date for terminations up to the period end.
        Assert.Equal(#5/31/2024#, _dossier.Terminated(New ContractDto With {.Period = June})(30003))
        Assert.False(_dossier.Terminated(may).ContainsKey(30003))
        ' A termination on the given date itself counts.
        Assert.Contains(30003, _dossier.TerminatedList(#5/31/2024#))
    End Sub

    <Fact>
    Public Sub ContractsAreTheDocumentsOfTheEmployeesDossiers()
        SignIn()
        Dim all As List(Of Contract) = Provider.Contract(New ContractDto)
        ' Only contract ids from 30101 to 30199 belong to this seed.
        Dim mine = all.Where(Function(c) c.id > 30100 AndAlso c.id < 30200).OrderBy(Function(c) c.id).ToList
        Assert.Equal({30001, 30002, 30003}, mine.Select(Function(c) c.Employee.id))
        Assert.Equal({1200000D, 850000D, 700000D}, mine.Select(Function(c) c.Salary))
        Assert.Equal("Beta Traders", mine(2).Branch.Name)
        ' An employee listed in Terminated gets no contracts at all.
        Assert.Empty(Provider.Contract(New ContractDto With {.Employeeid = 30003, .Terminated = New List(Of Integer) From {30003}}))
        ' Getdoc gives one row per document of the employee; 30002 has only contract 30102.
        Assert.Equal(30102, CInt(_document.Getdoc(30002).Rows.Cast(Of DataRow).Single()("Documentid")))
        Assert.Contains(Of Object)("Contract 2022/03 Peter Otieno", _contract.Rename())
    End Sub

    <Fact>
    Public Sub LoansAndTheirRepaymentSchedule()
        SignIn()
        Dim loan = Provider.Loan(New LoanDto With {.Employeeid = 30001, .LoanInfo = 1}).Single
        ' Six instalments of 100000: two repayments paid 200000, leaving 400000 due and 4
        ' instalments remaining.
        Assert.Equal({600000D, 200000D, 400000D, 4D}, {loan.Amount, loan.Paid, loan.Due, loan.Remain})
        Dim plain = Provider.Loan(New LoanDto With {.Employeeid = 30001}).Single
        ' Without LoanInfo no repayments are read, so Paid is 0 and all 6 instalments remain.
        Assert.Equal({0D, 6D}, {plain.Paid, plain.Remain})
        Assert.Null(plain.Repayments)
        ' Instalments a month apart from the loan date (2024-03-15), up to the date only.
        Dim schedule = Function(dt As Date) CType(CType(_loan.Repayment(dt), DataTable).Select("key=30601")(0)("Details")(0), List(Of Payment))
        ' Only instalments up to June 20 are listed: the 15th of April, May and June.
        Assert.Equal({#4/15/2024#, #5/15/2024#, #6/15/2024#}, schedule(#6/20/2024#).Select(Function(p) p.Date))
        ' On March 20 the first instalment (April 15) has not fallen due, so the list is empty.
        Assert.Empty(schedule(#3/20/2024#))
    End Sub

    <Fact>
    Public Sub MembershipsAndArrears()
        SignIn()
        Dim union = Provider.Membership(New ItemDto With {.Employeeid = 30001}).Single
        ' The union membership has rate 0.02 on base 5142.
        Assert.Equal({0.02D, 5142D}, {union.Value, union.Base})
        Dim fund = Provider.Membership(New ItemDto With {.Employeeid = 30002}).Single
        ' The fund's end date follows today's date, so this assertion changes month by month.
        Assert.Equal({"Staff welfare fund", 10000D, _date.LastDayofMonth(Today)}, {fund.Name, fund.Amount, fund.DateEnd})
        ' Without a scale there is no base and no rate, only the amount of the membership.
        Assert.Equal({0D, 0D}, {fund.Base, fund.Value})
        ' A scale with a base but no rate gives no rate and no amount.
        Dim rows = {({30003, 5136, 30703}), ({30703, 5152, 13401}), ({30703, 5151, 30712}), ({30712, 5152, 5142})}
        For Each r In rows : _data.Insert.Memory.Value(r(0), r(1), r(2), "Relation") : Next
        ' The scale needs a start date to be picked up.
        _data.Insert.Memory.Value(30703, 5113, #1/1/2024#, "Date")
        _data.Insert.Memory.Value(30711, 51, "2% vom Gehalt", "ShortText")
        Try
            Dim scaled = Provider.Membership(New ItemDto With {.Employeeid = 30003}).Single
            Assert.Equal({5142D, 0D, 0D}, {scaled.Base, scaled.Value, scaled.Amount})
            ' A scale's label in another language adds no membership.
            Assert.Single(Provider.Membership(New ItemDto With {.Employeeid = 30001}))
        Finally
            ' Removes the same rows in the same form, so the seed is as before.
            For Each r In rows : _data.Edit.Memory.Delete(r(0), r(1), r(2), "Relation") : Next
            _data.Edit.Memory.Delete(30703, 5113, Nothing, "Date")
            _data.Edit.Memory.Delete(30711, 51, Nothing, "ShortText")
        End Try
        Dim arrears = Provider.Arrears(New ItemDto With {.Employeeid = 30001})
        ' Arrears come in order; the first is the overtime of June 8, from 08:00 to 12:30.
        Assert.Equal({"Overtime", #6/8/2024 8:00:00 AM#, #6/8/2024 12:30:00 PM#}, {arrears(0).Name, arrears(0).DateStart, arrears(0).DateEnd})
        Assert.Equal(2, arrears.Count)
        Assert.Empty(Provider.Arrears(New ItemDto With {.Employeeid = 30002}))
    End Sub

End Class
