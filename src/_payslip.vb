' Builds one employee's payslip for a period from a PaySlipDto: basic salary, overtime and
' allowances become earnings, then contributions, loan and membership deductions, totals and net
' pay follow. Later steps read items added by earlier ones, since allowances, contributions and
' memberships look up their base amounts in the earnings list by id or name. PAYE reads the
' taxable amount set by the PSSSF.Employee contribution. Rates, the work schedule and attendance
' come from _rates, _settings and _attendance, and bits in info.info then blank chosen lists
' without changing the totals.
Imports Objects

Public Class _payslip
	Public Shared Function GetAll(info As PaySlipDto) As PaySlip
		Dim result As New PaySlip With {.id = 123456}
		With result
			.Period.DateStart = info.Period.DateStart
			.Period.DateEnd = info.Period.DateEnd
			.Employee = New Employee With {.id = info.Employee.id, .Name = info.Employee.Name}
			.Earnings = New List(Of Item)
			.Contributions = New List(Of Item)
			.Deductions = New List(Of Item)
			' The payslip id is written into info before info is passed to _attendance.Calculate.
			info.id = result.id
			.Attendance = _attendance.Calculate(info)

			Dim earningsHelper = New Item With {.id = _data._structure.field.Employment.salary, .Name = "Basic Salary"}
			If (Not IsNothing(info.Employee.Contract)) Then
				' Only the first contract is used, here and again for overtime pay and allowances.
				earningsHelper.Amount = info.Employee.Contract(0).Salary
			End If
			.Earnings.Add(earningsHelper)

			If (Not IsNothing(info.Employee.Overtime)) Then
				earningsHelper = New Item With {.Overtime = New List(Of Arrears)}
				For Each o In info.Employee.Overtime
					Dim tempObject = New Arrears With {.id = o.id}
					Dim day As String = o.DateStart.DayOfWeek.ToString
					tempObject.Name = $"{o.Name} - {day}"
					tempObject.Minutes = DateDiff(DateInterval.Minute, o.DateStart, o.DateEnd)
					tempObject.Date = o.DateStart
					' The rate stays 2 unless a schedule value matches the weekday's bit below.
					tempObject.Rate = 2
					Dim workingDayRate = _rates.GetRate(0, "Overtime", o.DateStart, "Workingday", False)
					Dim ws = _settings.GetSetting("WorkShedule", "Office", "Standard", o.DateStart)
					For Each t In ws.values
						' A working day of the schedule is paid at the working-day rate; other days keep rate 2.
						If (_attendance._weekDaysCode(o.DateStart.DayOfWeek) And t) Then tempObject.Rate = workingDayRate
						If (Not IsNothing(info.Employee.Contract)) Then tempObject.Amount = Math.Round(((info.Employee.Contract.First().Salary / 10380) * tempObject.Minutes) * tempObject.Rate, 2)
					Next
					earningsHelper.Overtime.Add(tempObject)
				Next
				earningsHelper.Name = "Overtime"
				earningsHelper.Amount = earningsHelper.Overtime.Sum(Function(x) x.Amount)
				.Earnings.Add(earningsHelper)
			End If

			If (Not IsNothing(info.Employee.Contract)) Then
				If (Not IsNothing(info.Employee.Contract(0).Allowances)) Then
					For Each Allowance In info.Employee.Contract(0).Allowances
						earningsHelper = New Item With {.id = Allowance.Account.id}
						' Base is the amount of the earning whose id equals Allowance.Base,
						' converted to a whole number, or zero when none matches. For example, a
						' base of 1500 with Value 0.1 gives 150, while an Allowance.Base of zero
						' uses the fixed Allowance.Amount instead.
						earningsHelper.Base = Convert.ToInt32(.Earnings.Where(Function(x) x.id = Allowance.Base).Select(Function(x) x.Amount).FirstOrDefault())
						earningsHelper.Value = Allowance.Value
						earningsHelper.Name = Allowance.Name
						earningsHelper.Amount = If(Allowance.Base > 0, Math.Round(earningsHelper.Base * Allowance.Value, 2), Allowance.Amount)
						.Earnings.Add(earningsHelper)
					Next
				End If
			End If
			.Earned = Math.Round(.Earnings.Sum(Function(x) x.Amount), 2)
			' PAYE uses .Taxable, which only PSSSF.Employee sets, so that contribution must come
			' earlier in the settings order. Contributions with any other name get a name but no
			' amount.
			For Each contributions In info.Settings.Select(Function(x) x.Contributions).ToList
				For Each contribution In contributions
					Dim contributionHelper = New Item
					If (contribution.Name = "PSSSF.Employee") Then
						' Unlike allowances, this base earning is found by its name, taken from
						' CalculateOn.
						contributionHelper.Base = Convert.ToInt32(.Earnings.Where(Function(x) x.Name = contribution.CalculateOn).Select(Function(x) x.Amount).FirstOrDefault())
						contributionHelper.Amount = Math.Round(contributionHelper.Base * contribution.Value, 2)
						contributionHelper.Value = contribution.Value
						.Taxable = .Earned - contributionHelper.Amount
					ElseIf (contribution.Name = "PAYE") Then
						contributionHelper.Amount = Math.Round(_rates.GetRate(.Taxable, contribution.CalculateOn, .Period.DateEnd, Nothing, True), 2)
					End If
					contributionHelper.Name = contribution.Name
					.Contributions.Add(contributionHelper)
				Next
			Next
			If (Not IsNothing(info.Employee.Loan)) Then
				For Each loan In info.Employee.Loan
					Dim tempObject = New Item With {.id = loan.id}
					tempObject.Name = $"Loan - {loan.Name}"
					Dim forDeduction = loan.Amount - If(IsNothing(loan.Repayments), 0, loan.Repayments.Where(Function(x) x.Date < info.Period.DateStart).Sum(Function(x) x.Amount))
					' What is still owed at the period's start: the full Emi while that covers it, what is left when less, nothing once repaid.
					tempObject.Amount = Math.Round(If(forDeduction >= loan.Emi, loan.Emi, If(forDeduction > 0, forDeduction, 0)), 2)
					.Deductions.Add(tempObject)
				Next
			End If
			If (Not IsNothing(info.Employee.Membership)) Then
				For Each deduction In info.Employee.Membership
					' A membership counts only when it spans the whole pay period.
					If (deduction.DateStart <= .Period.DateStart And deduction.DateEnd >= .Period.DateEnd) Then
						Dim tempObject = New Item With {.id = deduction.id, .Name = deduction.Name, .Value = deduction.Value}
						tempObject.Base = Convert.ToInt32(.Earnings.Where(Function(x) x.id = deduction.Base).Select(Function(x) x.Amount).FirstOrDefault())
						' The fixed deduction amount is used when no base id is given or the
						' matched earning is zero or missing.
						tempObject.Amount = If(deduction.Base > 0 AndAlso tempObject.Base > 0, Math.Round(tempObject.Base * deduction.Value, 2), deduction.Amount)
						.Deductions.Add(tempObject)
					End If
				Next
			End If
			.Deduction = Math.Round(.Deductions.Sum(Function(x) x.Amount), 2)
			.Taxes = Math.Round(.Contributions.Sum(Function(x) x.Amount), 2)
			' Totals are taken before the masking below, so net pay still includes lists that are
			' then blanked.
			.NetPay = .Earned - .Taxes - .Deduction
			' Bits 1, 2, 4 and 8 of info.info each drop one list from the returned payslip.
			If ((1 And info.info) <> 0) Then .Earnings = Nothing
			If ((2 And info.info) <> 0) Then .Deductions = Nothing
			If ((4 And info.info) <> 0) Then .Contributions = Nothing
			If ((8 And info.info) <> 0) Then .Attendance = Nothing
		End With
		Return result
	End Function
End Class
