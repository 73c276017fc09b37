' Counts weekdays in a period, with no holidays, and finds a month's last day.
Imports System
Imports SQLDataProvider._data

Public Module _date
    Public Function BusinessDays(Period As Objects.Period) As Object

        Dim dayCount As Integer = 0

        ' The end date is excluded, so Monday to the next Monday gives 5, and a start on or after
        ' the end gives 0.
        Do While Period.DateStart < Period.DateEnd

            If Period.DateStart.DayOfWeek <> DayOfWeek.Saturday AndAlso
                Period.DateStart.DayOfWeek <> DayOfWeek.Sunday Then

                dayCount += 1

            End If

            Period.DateStart = Period.DateStart.AddDays(1)
        Loop

        Return dayCount
    End Function

    Function LastDayofMonth(dt As DateTime) As Object

        Return DateSerial(dt.Year, dt.Month, DateTime.DaysInMonth(dt.Year, dt.Month))
    End Function

End Module
