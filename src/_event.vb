' Builds calendar events from rows of a shared in-memory data set and flattens them into named
' dates grouped by account name for a requested period. GetAll joins Relation and ShortText rows
' to get each event's id, account and names in the user's language, and left-joins optional date,
' color and recurrence values. GetFlat takes that list and expands each recurring event across one
' year from a start date derived from its recurrence text, keeping only dates inside the period.
Imports Objects

Public Class _event
    ''' <summary>
    ''' Events lacking either name in the user's language drop out because those are inner joins,
    ''' while a missing date, color or recurrence row yields Nothing through DefaultIfEmpty.
    ''' </summary>
    Shared Function GetAll() As List(Of [Event])
        Return (From [object] In _data.ds.Tables("Relation").Select("object=" & _data._structure.structure.identity & " and field=" & _data._structure.cluster.Identity.events)
                Join field In _data.ds.Tables("Relation").Select("Field=" & _data._structure.field.identif.account)
                        On [object]("value") Equals field("object")
                Join name_language In _data.ds.Tables("ShortText").Select("Field=" & _data.User.Language) On field("value") Equals name_language("object")
                Join name In _data.ds.Tables("ShortText").Select("Field=" & _data.User.Language) On [object]("value") Equals name("object")
                Group Join date_ In _data.ds.Tables("Date").Select("Field=" & _data._structure.field.chrono.date) On [object]("value") Equals date_("object") Into gd = Group
                From gdd In gd.DefaultIfEmpty
                Group Join color In _data.ds.Tables("ShortText").Select("Field=" & _data._structure.properties.color) On [object]("value") Equals color("object") Into gc = Group
                From gcd In gc.DefaultIfEmpty
                Group Join recurrence In _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.chrono.recurrence) On [object]("value") Equals recurrence("object") Into gf = Group
                From gfd In gf.DefaultIfEmpty
                Select New [Event] _
                With {
                                    .id = [object]("value"),
                                    .Account = New Identity() With {.id = field("value"), .Name = name_language("value")},
                                    .Name = name("value"),
                                    .Date = If(Not IsNothing(gdd), gdd("value"), Nothing),
                                    .Color = If(Not IsNothing(gcd), gcd("value"), Nothing),
                                    .Recurrence = If(Not IsNothing(gfd), gfd("value"), Nothing)
                                }).ToList()

    End Function

    Shared Function GetFlat(type As Integer, period As PeriodDto) As Dictionary(Of String, Dictionary(Of String, Date))
        Dim list = GetAll()
        Dim dic As New Dictionary(Of String, Dictionary(Of String, Date))
        For Each [event] In list
            If Not IsNothing([event].Recurrence) Then
                ' The recurrence text is read by position: characters 3 to 6 select an
                ' Easter-based start when they equal 1 or 2, otherwise characters 3-4 give the
                ' month and 5-6 the day, and characters from 8 on give the interval in minutes.
                Dim type_ As String = Mid([event].Recurrence, 1, 2)
                ' Mid returns the rest of the string when the requested length runs past the end,
                ' so the interval is everything from character 8.
                Dim interval As Integer = Mid([event].Recurrence, 8, [event].Recurrence.Length - 1)
                Dim start As Date
                If CInt(Mid([event].Recurrence, 3, 4)) = 1 Then
                    start = CatholicEaster.Gregorian(period.DateStart.Year)
                ElseIf CInt(Mid([event].Recurrence, 3, 4)) = 2 Then
                    ' Two days before Gregorian Easter of the period's start year.
                    start = DateAdd(DateInterval.Day, -2, CatholicEaster.Gregorian(period.DateStart.Year))
                Else
                    ' For example "xx0315" gives March 15 of the period's start year.
                    start = DateSerial(period.DateStart.Year, CInt(Mid([event].Recurrence, 3, 2)), CInt(Mid([event].Recurrence, 5, 2)))
                End If
                Dim minutesInYear As Long = DateDiff(DateInterval.Minute, start, DateAdd(DateInterval.Year, 1, start))
                ' For example an interval of 10080 minutes over a 525600-minute year gives 52.14,
                ' which CInt rounds to 52 occurrences.
                Dim index As Integer = CInt(minutesInYear / interval)
                For y = 1 To index
                    Dim field As New Dictionary(Of String, Date)
                    ' Later occurrences get a " 2", " 3" suffix so their keys differ within the
                    ' same account.
                    If y > 1 Then
                        field.Add([event].Name & " " & y, DateAdd(DateInterval.Minute, (y - 1) * interval, start))
                    Else
                        field.Add([event].Name, start)
                    End If
                    ' The first in-period entry's one-item dictionary becomes the account's
                    ' dictionary, and later entries are added to it.
                    If _data.GetValue(field) >= period.DateStart And _data.GetValue(field) <= period.DateEnd Then
                        If dic.ContainsKey([event].Account.Name) Then
                            ' Dictionary.Add throws if the account already holds an entry with
                            ' this name.
                            dic([event].Account.Name).Add(_data.GetKey(field), _data.GetValue(field))
                        Else
                            dic.Add([event].Account.Name, field)
                        End If
                    End If

                Next
            Else
                If [event].Date >= period.DateStart And [event].Date <= period.DateEnd Then
                    Dim field As New Dictionary(Of String, Date)
                    field.Add([event].Name, [event].Date)
                    If dic.ContainsKey([event].Account.Name) Then
                        dic([event].Account.Name).Add(_data.GetKey(field), _data.GetValue(field))
                    Else
                        dic.Add([event].Account.Name, field)
                    End If
                End If

            End If

        Next

        ' Outer key is the account name, inner key the event name, value its date.
        Return dic
    End Function

End Class
