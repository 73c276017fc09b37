' Builds per-day timesheets from a flat list of scheduled times, reads clock punches out of a
' payslip's attendance XML, and overlays rest days onto a computed attendance. Calculate depends
' on SetTimeSheet to create the scheduled days before it marks rest days. Shared fields hold state
' across every caller: GetPunches resets and refills the exception list, and Calculate resets the
' flat absence list.
Imports System.Xml.Linq

Public Class _attendance
    Shared Property SelectedObject
    Private Shared _holidays As Dictionary(Of String, Dictionary(Of String, Date))
    Private Shared _dayoff As New Dictionary(Of String, Dictionary(Of String, Date))
    Private Shared _restDays As New List(Of Date)
    Private Shared _absences As New Dictionary(Of Integer, List(Of Date))
    Private Shared _flatabsence As New List(Of Date)
    Private Shared _punches As New List(Of Objects.Attendance)
    Private Shared _workSchedule As New Dictionary(Of Date, Integer)
    ''' <summary>
    ''' Refilled by each GetPunches call with the punches whose XML element carries any attribute.
    ''' </summary>
    Private Shared _exceptions As New List(Of Date)
    ''' <summary>
    ''' Index 0 holds 64 and indexes 1 to 6 hold 1 through 32, so each index maps to a distinct
    ''' single bit.
    ''' </summary>
    Friend Shared _weekDaysCode As Array = {64, 1, 2, 4, 8, 16, 32}

    ''' <summary>
    ''' Falls back to the Office/Standard schedule. The first contract's WorkShedule must hold two
    ''' dot-separated parts; for example, "Office.Night" is looked up as tags Office and Night.
    ''' </summary>
    Public Shared Function GetWorkShedule(employee As Objects.Employee, period As Objects.PeriodDto)
        Dim ws = _settings.GetFlatShedule("WorkShedule", "Office", "Standard", period)
        If Not IsNothing(employee.Contract) AndAlso Not IsNothing(employee.Contract(0).WorkShedule) Then
            Dim tags As String() = employee.Contract(0).WorkShedule.Split(".", StringSplitOptions.None)
            ws = _settings.GetFlatShedule("WorkShedule", tags(0), tags(1), period)
        End If
        Return ws

    End Function

    Public Shared Function SetTimeSheet(ws As List(Of Date)) As Objects.Attendance
        Dim attendance As New Objects.Attendance

        ' Groups the times by calendar date. For example, 08:00, 12:00, 13:00 and 17:00 on one
        ' date become two spans of 240 minutes each, giving 480 expected minutes.
        Dim groupedByDate = ws.GroupBy(Function(x) New With {Key x.Date}).Select(Function(grp) New With {.key = grp.Key.Date, .value = grp.ToList()}).ToList()
        For Each item In groupedByDate
            ' A day with an odd number of times is skipped entirely, because the last entry would
            ' have no partner.
            If item.value.Count > 0 And _number.IsEven(item.value.Count) Then
                Dim ts As New Objects.TimeSheet With {.ESpans = New List(Of Objects.Span)}
                ts.Date = item.key
                ' Pairs consecutive entries as in and out, so each day's times must already be in
                ' order; GroupBy keeps their input order.
                For i As Integer = 0 To item.value.Count - 1 Step 2
                    Dim span As New Objects.Span With {.In = New Objects.Punch, .Out = New Objects.Punch}
                    span.In.Scheduled = item.value(i)
                    span.Out.Scheduled = item.value(i + 1)
                    span.Minutes = DateDiff(DateInterval.Minute, span.In.Scheduled, span.Out.Scheduled)
                    ts.ESpans.Add(span)

                Next
                ts.ExpectedMinutes = ts.ESpans.Sum(Function(x) x.Minutes)
                attendance.TimeSheet.Add(ts)
            End If

        Next
        Return attendance
    End Function
    Public Shared Function GetPunches(payslip As Objects.PaySlip)
        Dim lstpunches As New List(Of Date)
        _exceptions = New List(Of Date)
        Try
            If Not IsNothing(payslip.Attendance) Then
                Dim xDoc As XDocument = XDocument.Parse(payslip.Attendance.xml)
                For Each objxmlnode As XElement In xDoc.Elements().First.Elements
                    For Each nchild As XElement In objxmlnode.Elements

                        If nchild.HasAttributes Then
                            ' An attributed punch still goes into the returned list as well, so
                            ' exceptions are a subset of the punches.
                            _exceptions.Add(Date.ParseExact(objxmlnode.Attributes().First.Value & " " & nchild.Value, "yyyy-MM-dd HH:mm", Nothing))
                        End If
                        ' Joins the parent's first attribute (the day) with the child's HH:mm text
                        ' into one timestamp.
                        lstpunches.Add(Date.ParseExact(objxmlnode.Attributes().First.Value & " " & nchild.Value, "yyyy-MM-dd HH:mm", Nothing))
                    Next
                Next
            End If
        Catch ex As Exception
            ' Parse and format errors reach the caller unchanged.
            Throw
        End Try

        Return lstpunches
    End Function
    Public Shared Function Calculate(info As Objects.PaySlipDto)
        _flatabsence = New List(Of Date)
        ' A payslip with an id of zero or less yields Nothing.
        If info.id > 0 Then
            Dim attendance As Objects.Attendance = SetTimeSheet(info.WorkSchedule)
            ' This total is computed before rest days are merged, so unscheduled rest days added
            ' below never count toward it.
            attendance.ExpextedMinutes = attendance.TimeSheet.Sum(Function(x) x.ExpectedMinutes)
            For Each _rd In info.RestDays
                For Each dt In _rd.Value
                    Dim ts = attendance.TimeSheet.Where(Function(x) x.Date = dt.Value).SingleOrDefault()
                    If IsNothing(ts) Then
                        ' A rest day with no scheduled timesheet gets a new entry that has no
                        ' spans.
                        attendance.TimeSheet.Add(New Objects.TimeSheet With {.Date = dt.Value, .Daytype = _rd.Key, .Description = dt.Key})
                    Else
                        ' On a scheduled rest day, the actual spans share the expected list, so
                        ' the day reads as fully attended.
                        ts.ASpans = ts.ESpans
                        ts.Daytype = _rd.Key
                        ts.Description = dt.Key
                    End If

                Next
            Next
            Return attendance
        End If
        Return Nothing
    End Function
    Public Shared Function GetOvertime(period As Objects.PeriodDto)
        Return Date.ParseExact(period.DateStart, "yyyy-MM-dd HH:mm", Nothing)
    End Function
    Public Shared Function IsOdd(number As Integer) As Boolean

        ' VB's Mod keeps the sign, so -3 Mod 2 is -1; IsEven(-3) is therefore False and IsOdd(-3)
        ' is True.
        Return Not IsEven(number)
    End Function
    Public Shared Function IsEven(number As Integer) As Boolean
        Return number Mod 2 = 0
    End Function

End Class
