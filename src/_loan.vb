''' <summary>
''' Assembles loan records from a generic dataset where each fact sits in a typed table (Relation,
''' ShortText, Decimal, Integer, Date) keyed by object and field, and a row's value points to
''' another row's object. GetAll chains joins from employee to loan, then to name, account, amount,
''' tenure and date. It optionally attaches recorded repayments and derives instalment, remaining,
''' paid and due figures. AsTable groups GetAll's result per employee. Repayment separately projects
''' a monthly instalment schedule up to a given date from the same shared _data.ds tables.
''' </summary>
Public Class _loan

    Public Shared Function GetAll(info) As List(Of Objects.Loan)
        Dim repayments = New DataTable
        ' Bitwise test: recorded repayments are gathered only when the lowest bit of loaninfo is
        ' set. Otherwise repayments stays an empty table, so every loan gets no repayments, Paid 0
        ' and Remain equal to Tenure.
        If 1 And info.loaninfo Then
            ' Pairs each repayment relation (object is the loan, value is the repayment) with that
            ' repayment's amount row through the relation's value.
            Dim loan = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.repayment).Join(_data.ds.Tables("Decimal").Select("Field=" & _data._structure.field.quant.amount), Function(r) r("value"), Function(m) m("object"), Function(r, m) New With {r, m})
            ' Adds each repayment's date, then groups by loan id; a repayment lacking an amount or
            ' a date drops out of these inner joins.
            Dim byLoan = loan.Join(_data.ds.Tables("Date").Select("Field=" & _data._structure.field.chrono.date), Function(a) a.r("value"), Function(d) d("object"), Function(a, d) New With {a.r, a.m, d}).GroupBy(Function(a) a.r("object"), Function(key, a) New With {.key = key, .c = a})
            ' Each group becomes the loan key plus its payments sorted by date, so Details lists
            ' payments oldest first.
            Dim process = From a In byLoan
                          Let details = (From g In a.c Select New Objects.Payment With {.id = g.r("value"), .Date = g.d("value"), .Amount = g.m("value")}).ToList()
                          Select New With {.key = a.key, .Details = (From x In details Order By x.Date).ToList()}
            repayments = CustomLINQtoDataSetMethods.CopyToDataTable(process)
        End If
        ' Concatenating Nothing adds no text, so an employeeid of 0 or less leaves the value
        ' filter off and keeps every employee row; loanid on the next line works the same way.
        Dim employees = _data.ds.Tables("Relation").Select("object=" & _data._structure.Structure.Identity & " and field=" & _data._structure.cluster.identity.employee & If(info.employeeid > 0, " and value=" & info.employeeid, Nothing))
        Dim object_document_loan = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.loan & If(info.loanid > 0, " and value=" & info.loanid, Nothing))
        ' Matching the employee's value to the loan relation's object makes r("value") the loan id
        ' that every later join keys on.
        Dim ob1 = employees.Join(object_document_loan, Function(e) e("value"), Function(r) r("object"), Function(e, r) New With {e, r})
        Dim loanidentif = _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.identif.name)
        Dim ob2 = ob1.Join(loanidentif, Function(a) a.r("value"), Function(n) n("object"), Function(a, n) New With {a, n})
        Dim identif = _data.ds.Tables("Relation").Select("Field=" & _data._structure.field.identif.account)
        ' The account relation's value is the account object, whose name comes from ShortText rows
        ' whose field is the current user's language.
        Dim ob3 = ob2.Join(identif, Function(a) a.a.r("value"), Function(a) a("object"), Function(b, a) New With {b, a})
        Dim accountname = _data.ds.Tables("ShortText").Select("Field=" & _data.User.Language)
        Dim named = ob3.Join(accountname, Function(a) a.a("value"), Function(an) an("object"), Function(a, an) New With {a, an})
        ' These joins are inner, so a loan lacking a name, account, account name, amount, tenure
        ' or date is left out. A loan with several matching rows for one field appears once per
        ' match.
        Dim ob4 = named.Join(_data.ds.Tables("Decimal").Select("Field=" & _data._structure.field.quant.amount), Function(a) a.a.b.a.r("value"), Function(m) m("object"), Function(a, m) New With {a, m})
        Dim ob5 = ob4.Join(_data.ds.Tables("Integer").Select("Field=" & _data._structure.field.quant.tenure), Function(a) a.a.a.b.a.r("value"), Function(t) t("object"), Function(a, t) New With {a, t})
        Dim dates = _data.ds.Tables("Date").Select("Field=" & _data._structure.field.chrono.date)
        Dim ob6 = ob5.Join(dates, Function(a) a.a.a.a.b.a.r("value"), Function(d) d("object"), Function(a, d) New With {a, d})
        ' GroupJoin keeps loans that have no repayment row, and DefaultIfEmpty below turns that
        ' case into a single result whose grd is Nothing.
        Dim ob7 = ob6.GroupJoin(repayments.AsEnumerable, Function(a) a.a.a.a.a.b.a.r("value"), Function(rp) rp("key"), Function(a, b) New With {a, .gr = b})
        ' The initializer reads properties set earlier in it (.Amount, .Tenure, .Repayments,
        ' .Paid), so their order matters. grd(1) reads the column at index 1, the Details list.
        ' With no repayments, Paid is 0, Due equals Amount and Remain equals Tenure. Example:
        ' Amount 1000, Tenure 3 and two payments of 333.33 give Emi 333.33, Paid 666.66, Due
        ' 333.34 and Remain 1.
        Return (From a In ob7
                    From grd In a.gr.DefaultIfEmpty
                    Select New Objects.Loan() With {.id = a.a.a.a.a.a.b.a.r("value"), .Employee = a.a.a.a.a.a.b.a.e("value"), .Name = a.a.a.a.a.a.b.n("value"), .Date = a.a.d("value"),
                                                    .Account = New Objects.Identity With {.id = a.a.a.a.a.a.a("value"), .Name = a.a.a.a.a.an("value")}, .Amount = a.a.a.a.m("value"), .Tenure = a.a.a.t("value"),
                                                    .Remain = a.a.a.t("value") - If(IsNothing(grd), 0, grd(1).count),
                                                    .Repayments = If(IsNothing(grd), Nothing, grd(1)), .Emi = Math.Round(.Amount / .Tenure, 2),
                                                    .Paid = If(IsNothing(.Repayments), 0, .Repayments.Sum(Function(x) x.Amount)), .Due = .Amount - .Paid}).ToList
    End Function

    Public Shared Function AsTable(info) As DataTable
        ' Produces one row per employee id, with that employee's loans in Leafs.
        Return CustomLINQtoDataSetMethods.CopyToDataTable(From r In GetAll(info) Group By key = r.Employee Into c = Group
                                                          Select New With {.key = key, .Leafs = (From g In c Select g).ToList})

    End Function

    Public Shared Function Repayment(dt As Date)
        ' Only loan relations whose object is the Document structure are read; their value is the
        ' loan id.
        Dim oloan = _data.ds.Tables("Relation").Select("object=" & _data._structure.Structure.Document & " and field=" & _data._structure.field.document.loan)
        Dim oamount = _data.ds.Tables("Decimal").Select("Field=" & _data._structure.field.quant.amount)
        Dim loanamount = oloan.Join(oamount, Function(r) r("value"), Function(m) m("object"), Function(r, m) New With {r, m})
        Dim otenure = _data.ds.Tables("Integer").Select("Field=" & _data._structure.field.quant.tenure)
        Dim ttenure = loanamount.Join(otenure, Function(a) a.r("value"), Function(t) t("object"), Function(a, t) New With {a, t})
        Dim odate = _data.ds.Tables("Date").Select("Field=" & _data._structure.field.chrono.date)
        Dim process = ttenure.Join(odate, Function(a) a.a.r("value"), Function(d) d("object"), Function(a, d) New With {a.a.r, a.a.m, a.t, d})
        ' Groups by loan id, so there is usually one Loan per group and more only when amount,
        ' tenure or date has several rows.
        Dim byLoan = process.GroupBy(Function(a) a.r("value"), Function(key, a) New With {.key = key, .c = a})
        Dim loanGroups = (From a In byLoan
                   Let details = (From c In a.c Select New Objects.Loan With {.Date = c.d("value"), .Amount = c.m("value"), .Tenure = c.t("value")})
                   Select New With {.key = a.key, .Details = details.ToList}).ToList
        For Each loans In loanGroups
            For Each loan In loans.Details
                loan.Repayments = New List(Of Objects.Payment)
                ' Instalment n falls n months after the loan date, and DateAdd clamps to the month
                ' end, so the 31st plus one month lands on a shorter month's last day. If dt is
                ' two and a half months after the loan date, only instalments 1 and 2 are kept. A
                ' Tenure of 0 or less adds none.
                For tenure = 1 To loan.Tenure
                    Dim repaydate = DateAdd(DateInterval.Month, tenure, loan.Date)
                    If repaydate <= dt Then
                        ' Each instalment is Amount/Tenure rounded to 2 places, the same figure as
                        ' GetAll's Emi, so 1000 over 3 gives 333.33.
                        Dim payment As New Objects.Payment With {.Amount = Math.Round(loan.Amount / loan.Tenure, 2), .Date = repaydate}
                        loan.Repayments.Add(payment)
                    End If
                Next
            Next
        Next
        ' Details here is a list of payment lists, with one inner list for each Loan in the group.
        Dim process2 = From r In loanGroups
                       Let object_ = r.key,
                       repayments = (From x In r.Details Select x.Repayments).ToList
                       Select New With {.key = object_, .Details = repayments}

        Return CustomLINQtoDataSetMethods.CopyToDataTable(process2)
    End Function
End Class
