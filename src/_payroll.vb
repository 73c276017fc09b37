' Builds a payroll for one period by first registering two contribution rates as settings: a
' pension scheme rate looked up at the period end, and PAYE calculated on salary tax. It then
' writes the period and settings onto the shared _data.User and looks up the payroll record whose
' period dates match. Next it fetches the employees and adds one payslip per employee, reusing a
' single PaySlipDto whose Employee and WorkSchedule are overwritten on each pass.
Imports Objects
Public Class _payroll

    Public Shared Function GetAll(info As PayrollDto) As Payroll
        Dim payroll As Payroll

        Dim payrollSettings = New Setting
        Dim psssf_employee = New Rate

        psssf_employee.Name = "PSSSF.Employee"
        ' "PSSSF.Employee" splits into "PSSSF", the group passed to _rates.GetRate, and
        ' "Employee", the key read from its result.
        Dim scheme = psssf_employee.Name.Split(".")
        psssf_employee.CalculateOn = _data.GetKey(_rates.GetRate(0, scheme(0), info.Period.DateEnd, Nothing, False)(scheme(1)))
        psssf_employee.Value = _data.GetValue(_rates.GetRate(0, scheme(0), info.Period.DateEnd, Nothing, False)(scheme(1)))
        payrollSettings.Contributions.Add(psssf_employee)

        Dim payee = New Rate
        payee.Name = "PAYE"
        payee.CalculateOn = "SalaryTax"
        payrollSettings.Contributions.Add(payee)

        ' The period and settings are stored here, before any employee, attendance or payslip
        ' lookup below runs.
        _data.User.Period.DateStart = info.Period.DateStart
        _data.User.Period.DateEnd = info.Period.DateEnd
        _data.User.Settings.Add(payrollSettings)

        Dim PayrollFieldsPeriod = _data.ds.Tables("Relation").Select("object=" & _data._structure.structure.earning & " and field=" & _data._structure.cluster.earning.payroll)
        Dim period = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.chrono.period)

        ' Links payroll relations to their period objects, then to the start and end date rows,
        ' keeping those whose dates equal the requested ones.
        Dim payrollvariation = From r In PayrollFieldsPeriod
                               Join p In period On r("value") Equals p("object")
                               Join ps In _data.ds.Tables("Date").Select("field=" & _data._structure.field.chrono.DateStart) On p("value") Equals ps("object")
                               Where If(IsNothing(info.Period.DateStart), Nothing, ps("value") = info.Period.DateStart)
                               Join pe In _data.ds.Tables("Date").Select("field=" & _data._structure.field.chrono.DateEnd) On p("value") Equals pe("object")
                               Where If(IsNothing(info.Period.DateEnd), Nothing, pe("value") = info.Period.DateEnd)
                               Select New Payroll() With
                               {
                                   .Id = r("value"),
                                   .Period = New Period() With
                                   {
                                       .DateStart = ps("value"),
                                       .DateEnd = pe("value")
                                   }
                               }
        ' SingleOrDefault gives Nothing when no period matches and throws when more than one does.
        payroll = payrollvariation.SingleOrDefault
        Dim empinfo As EmployeeDto = New Objects.EmployeeDto With {.Employeeid = info.Employeeid, .Companyid = info.Companyid, .Info = 122, .Contract = New ContractDto With {.ContractInfo = 28, .Account = info.Account}}
        empinfo.Contract.Period = info.Period
        empinfo.Loan = New LoanDto With {.LoanInfo = 1}
        empinfo.Membership = New ItemDto
        Dim employees As List(Of Employee) = _employee.GetAll(empinfo)

        ' With no matching record, an empty Payroll still collects the payslips.
        If IsNothing(payroll) Then payroll = New Payroll()
        payroll.PaySlips = New List(Of PaySlip)
        Dim paySlip = New PaySlipDto
        paySlip.RestDays = _event.GetFlat(0, info.Period)
        paySlip.Period = info.Period
        paySlip.info = info.info
        paySlip.Settings.Add(payrollSettings)

        ' An empty employee list leaves PaySlips empty but not Nothing.
        For Each employee In employees
            paySlip.Employee = employee
            paySlip.WorkSchedule = _attendance.GetWorkShedule(employee, info.Period)
            payroll.PaySlips.Add(_payslip.GetAll(paySlip))
        Next
        GetAll = payroll
    End Function
End Class
