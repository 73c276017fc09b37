Imports SQLDataProvider
Imports Objects

''' <summary>
''' The payroll of June 2024 (cycle 80001 of 80-payroll.sql) on the employees of 30-employees.sql.
''' </summary>
Public Class PayrollTests
    Private Shared Function June() As PeriodDto
        Return New PeriodDto With {.DateStart = #6/1/2024#, .DateEnd = #6/30/2024#}
    End Function

    ''' <summary>
    ''' Signs in before every run, because Provider.Payroll reads the shared state that SignIn sets
    ''' up. Any Period the caller put on the PayrollDto is overwritten with June.
    ''' </summary>
    Private Shared Function Run(info As PayrollDto) As Payroll
        SignIn()
        info.Period = June()
        Return Provider.Payroll(info)
    End Function

    ''' <summary>
    ''' Calls _payslip.GetAll directly with an empty work schedule and no rest days. The slip is
    ''' therefore built only from the Employee object the test passes in. SignIn is not called here.
    ''' </summary>
    Private Shared Function Slip(employee As Employee) As PaySlip
        Return _payslip.GetAll(New PaySlipDto With {.Employee = employee, .Period = June(), .WorkSchedule = New List(Of Date),
            .RestDays = New Dictionary(Of String, Dictionary(Of String, Date))})
    End Function

    <Fact>
    Public Sub PayrollOfJuneHasAPaySlipPerEmployeeInForce()
        ' An empty PayrollDto has no employee or company filter, so the whole June cycle is built.
        Dim payroll = Run(New PayrollDto)
        Assert.Equal(80001, payroll.Id)
        Assert.Equal(#6/30/2024#, payroll.Period.DateEnd)
        ' Only ids from 30000 to 39999 are kept, so slips for other seeded employees don't disturb
        ' the check. Assert.Equal on sequences also checks the order.
        Assert.Equal({30001, 30002}, payroll.PaySlips.Select(Function(p) p.Employee.id).Where(Function(id) id >= 30000 AndAlso id < 40000))
        Dim john = payroll.PaySlips.Single(Function(p) p.Employee.id = 30001)
        ' Overtime: 1,200,000 / 10380 per minute, 270 and 120 minutes at rate 2; housing 10% of salary.
        Assert.Equal({1200000D, 90173.41D, 120000D, 50000D}, john.Earnings.Select(Function(e) e.Amount))
        ' The two spans total 390 minutes. At rate 2 that is 780 paid minutes, and 780 × 1,200,000
        ' / 10,380 = 90,173.41.
        Assert.Equal({270L, 120L}, john.Earnings(1).Overtime.Select(Function(o) o.Minutes))
        ' PSSSF 5% of basic; PAYE on 1,400,173.41: 20,000 + 48,000 + 60,000 + 30% of 400,173.41.
        Assert.Equal({60000D, 248052.02D}, john.Contributions.Select(Function(c) c.Amount))
        Assert.Equal({100000D, 24000D}, john.Deductions.Select(Function(d) d.Amount))
        ' Gross is 1,200,000 + 90,173.41 + 120,000 + 50,000 = 1,460,173.41. Less the 60,000 PSSSF,
        ' the PAYE base is 1,400,173.41. Less 308,052.02 of contributions and 124,000 of
        ' deductions, net pay is 1,028,121.39.
        Assert.Equal(1028121.39D, john.NetPay)
        ' June 2024 has 20 weekdays (3–7, 10–14, 17–21 and 24–28 June), each expected at 540
        ' minutes.
        Assert.Equal(20 * 540, john.Attendance.ExpextedMinutes)
        ' A Daytype on 17 June shows that the seed's rest days were merged into the payroll's
        ' timesheet.
        Assert.NotNull(john.Attendance.TimeSheet.Single(Function(t) t.Date = #6/17/2024#).Daytype)
    End Sub

    <Fact>
    Public Sub InfoBitsDropSectionsAndAPeriodWithoutStaffGivesNoPaySlips()
        ' info 5 (bits 1 and 4) leaves out earnings and contributions, and info 10 (bits 2 and 8)
        ' leaves out deductions and attendance. Net pay is still filled in when sections are
        ' dropped.
        Dim grace = Run(New PayrollDto With {.Employeeid = 30002, .info = 5}).PaySlips.Single
        Assert.True(grace.Earnings Is Nothing AndAlso grace.Contributions Is Nothing)
        Assert.True(grace.Deductions IsNot Nothing AndAlso grace.Attendance IsNot Nothing)
        Assert.Equal(755125D, grace.NetPay)
        grace = Run(New PayrollDto With {.Employeeid = 30002, .info = 10}).PaySlips.Single
        Assert.True(grace.Earnings IsNot Nothing AndAlso grace.Contributions IsNot Nothing)
        Assert.True(grace.Deductions Is Nothing AndAlso grace.Attendance Is Nothing)
        ' Beta Traders' only employee left on 2024-05-31.
        Assert.Empty(Run(New PayrollDto With {.Companyid = 100021}).PaySlips)
    End Sub

    <Fact>
    Public Sub PunchesPairIntoSpansAndDaysWithAnOddCountAreDropped()
        ' 3 June has four punches and 4 June has three. GetPunches returns all seven as one flat
        ' list, and the 17:00 punch counts even though it carries an x attribute.
        Dim punches As List(Of Date) = _attendance.GetPunches(New PaySlip With {.Attendance = New Attendance With {
            .xml = "<P><D d=""2024-06-03""><T>08:00</T><T>12:00</T><T>13:00</T><T x=""1"">17:00</T></D><D d=""2024-06-04""><T>08:00</T><T>12:00</T><T>13:00</T></D></P>"}})
        Assert.Equal(7, punches.Count)
        ' SetTimeSheet pairs the punches of each day in order. 4 June has an odd count, so it is
        ' dropped and only 3 June remains.
        Dim ts = Assert.Single(_attendance.SetTimeSheet(punches).TimeSheet)
        Assert.Equal(#6/3/2024#, ts.Date)
        ' 08:00–12:00 and 13:00–17:00 are 240 minutes each, and 480 is their sum.
        Assert.Equal({240L, 240L}, ts.ESpans.Select(Function(s) s.Minutes))
        Assert.Equal(480, ts.ExpectedMinutes)
    End Sub

    <Fact>
    Public Sub CalculateMergesRestDaysIntoTheTimeSheet()
        ' The work schedule is read as start/end pairs: 08:00–17:00 on 3 June and on 4 June, 540
        ' minutes each. 4 June is also a public holiday, and 8 June is a weekend day that has no
        ' schedule.
        Dim info As New PaySlipDto With {.id = 1, .WorkSchedule = New List(Of Date) From {#6/3/2024 08:00#, #6/3/2024 17:00#, #6/4/2024 08:00#, #6/4/2024 17:00#},
            .RestDays = New Dictionary(Of String, Dictionary(Of String, Date)) From {
                {"Public holidays", New Dictionary(Of String, Date) From {{"Eid", #6/4/2024#}}}, {"Weekend", New Dictionary(Of String, Date) From {{"Saturday", #6/8/2024#}}}}}
        Dim attendance As Attendance = _attendance.Calculate(info)
        ' 1080 = 2 × 540. The holiday on 4 June still counts as expected time because it is
        ' scheduled.
        Assert.Equal(1080, attendance.ExpextedMinutes)
        Dim days = attendance.TimeSheet.ToDictionary(Function(t) t.Date)
        ' The dictionary's Values come out in insertion order: 3 June (normal), 4 June, 8 June.
        Assert.Equal({Nothing, "Public holidays", "Weekend"}, days.Values.Select(Function(t) t.Daytype))
        ' On a scheduled rest day the actual spans are the same list instance as the expected
        ' spans.
        Assert.Same(days(#6/4/2024#).ESpans, days(#6/4/2024#).ASpans)
        Assert.Equal("Saturday", days(#6/8/2024#).Description)
        ' An unscheduled rest day takes its description from the inner dictionary key and has no
        ' expected spans.
        Assert.Null(days(#6/8/2024#).ESpans)
    End Sub

    <Fact>
    Public Sub PaySlipDeductsTheLoanEmiAndMembershipsCoveringThePeriod()
        ' The loan deducts its EMI of 50,000. Membership 3 is 2% of the 1,000,000 salary, which is
        ' 20,000, and membership 4 is a fixed 10,000 that runs to 30 June. Membership 5 starts on
        ' 10 June, does not cover the whole period, and gives nothing. Net pay is 1,000,000 −
        ' 80,000 = 920,000.
        Dim employee As New Employee With {.id = 1, .Contract = New List(Of Contract) From {New Contract With {.Salary = 1000000}},
            .Loan = New List(Of Loan) From {New Loan With {.id = 2, .Amount = 300000, .Tenure = 6, .Emi = 50000, .Repayments = New List(Of Payment) From {
                New Payment With {.Date = #5/15/2024#, .Amount = 60000}}}},
            .Membership = New List(Of Item) From {
                New Item With {.id = 3, .Base = 5142, .Value = 0.02D, .Amount = 0.02D, .DateStart = #1/1/2024#, .DateEnd = #12/31/2024#},
                New Item With {.id = 4, .Base = 13402, .Value = 10000, .Amount = 10000, .DateStart = #1/1/2024#, .DateEnd = #6/30/2024#},
                New Item With {.id = 5, .Base = 5142, .Value = 0.5D, .DateStart = #6/10/2024#, .DateEnd = #12/31/2024#}}}
        Dim result = Slip(employee)
        ' The loan deduction comes first, followed by memberships in list order.
        Assert.Equal({2, 3, 4}, result.Deductions.Select(Function(d) d.id))
        Assert.Equal({50000D, 20000D, 10000D}, result.Deductions.Select(Function(d) d.Amount))
        Assert.Equal(920000D, result.NetPay)
    End Sub

    <Fact>
    Public Sub LoanDeductsTheEmiWhatIsLeftOrNothingOfWhatIsOwedAtThePeriodStart()
        ' The June 15 payment falls inside the period. It does not lower what is owed at the
        ' period start, which counts only the May payment.
        Dim paid = Function(amount As Decimal) New List(Of Payment) From {New Payment With {.Date = #5/15/2024#, .Amount = amount}, New Payment With {.Date = #6/15/2024#, .Amount = 50000}}
        ' The first loan has no repayments, so it owes 300,000 and pays the full 100,000 EMI. The
        ' second owes 50,000, which is less than the EMI, so it pays 50,000. The third owes
        ' nothing and pays 0. Select's index gives the ids 0, 1 and 2.
        Dim loans = {Nothing, paid(250000), paid(300000)}.Select(Function(r, i) New Loan With {.id = i, .Amount = 300000, .Tenure = 3, .Emi = 100000, .Repayments = r})
        Dim result = Slip(New Employee With {.id = 1, .Loan = loans.ToList})
        Assert.Equal({100000D, 50000D, 0D}, result.Deductions.Select(Function(d) d.Amount))
    End Sub

    <Fact>
    Public Sub OvertimeOnAWorkingDayIsPaidAtTheWorkingDayRateAndOnARestDayAtTwo()
        SignIn()
        ' 1,038,000 / 10,380 is 100 per minute. 12 June 2024 is a Wednesday with 120 overtime
        ' minutes; 23 June is a Sunday with 180.
        Dim result = Slip(New Employee With {.id = 1, .Contract = New List(Of Contract) From {New Contract With {.Salary = 1038000}},
            .Overtime = New List(Of Arrears) From {New Arrears With {.DateStart = #6/12/2024 6:00:00 PM#, .DateEnd = #6/12/2024 8:00:00 PM#},
                New Arrears With {.DateStart = #6/23/2024 9:00:00 AM#, .DateEnd = #6/23/2024 12:00:00 PM#}},
            .Membership = New List(Of Item) From {New Item With {.id = 4, .Amount = 10000, .DateStart = #1/1/2024#, .DateEnd = #6/30/2024#}}})
        ' 120 × 100 × 1.5 = 18,000 for the working day, and 180 × 100 × 2 = 36,000 for the rest
        ' day.
        Assert.Equal({18000D, 36000D}, result.Earnings(1).Overtime.Select(Function(o) o.Amount))
        ' A membership without a base deducts its amount, not a share of the overtime.
        Assert.Equal(10000D, result.Deductions.Single.Amount)
    End Sub
End Class
