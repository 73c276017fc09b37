''' <summary>
''' Calculation model of the Catholic calendar for Easter in all years.
''' </summary>
Public Class CatholicEaster

    ''' <summary>
    ''' Calculate Gregorian dates for Easter in any year after the introduction of the Gregorian calendar reform.
    ''' </summary>
    ''' <returns>The date of Easter Sunday.</returns>
    Public Shared Function Gregorian(Year As Integer)
        Dim ary = CatholicEaster.FromYear(Year)
        ' The function has no As clause, so the Date from DateSerial is returned as Object.
        Gregorian = DateSerial(ary(0), ary(1), ary(2))
    End Function


    ''' <summary>
    ''' Calculate dates for Easter in any year after the introduction of the Gregorian calendar reform.
    ''' </summary>
    ''' <param name="year">Any year after 1582, when Gregorian calendar was introduced.</param>
    ''' <returns>An integer array containing the year, month and day.</returns>
    Public Shared Function FromYear(year As Integer) As Integer()
        Dim y As Integer = year
        Dim a As Integer = y Mod 19 'Be careful Mod in VB is remainder NOT modulo.
        Dim b As Integer = y \ 100
        Dim c As Integer = y Mod 100
        Dim d As Integer = b \ 4    'Be careful \ operator in VB is integer division. Not division with remainder.
        Dim e As Integer = b Mod 4
        Dim g As Integer = (b + 8) \ 25
        Dim h As Integer = (b - g + 1) \ 3
        Dim j As Integer = ((19 * a) + b - d - h + 15) Mod 30
        Dim k As Integer = c \ 4
        Dim m As Integer = c Mod 4
        ' Adding 32 keeps this operand non-negative (j at most 29, m at most 3), so for
        ' non-negative years the remainder equals the modulo.
        Dim n As Integer = (32 + (2 * e) + (2 * k) - j - m) Mod 7
        Dim r As Integer = (a + (11 * j) + (22 * n)) \ 451
        Dim sum As Integer = j + n - (7 * r) + 114
        ' For 2024: a=10, b=20, j=4, n=5, r=0, sum=123, so month 3 and day 31, giving March
        ' 31.
        Dim month As Integer = sum \ 31
        Dim day As Integer = (sum Mod 31) + 1

        FromYear = {year, month, day}
    End Function

End Class

''' <summary>
''' Calculation model of the Orthodox calendar for Easter in all years.
''' </summary>
Public Class OrthodoxEaster

    ''' <summary>
    ''' The result is a Gregorian date, and the fixed constants bake in the 13-day Julian to
    ''' Gregorian gap that holds for 1900 to 2099.
    ''' </summary>
    Public Shared Function FromYear(year As Integer) As Integer()
        Dim a As Integer = year Mod 19
        Dim b As Integer = year Mod 7
        Dim c As Integer = year Mod 4
        Dim d As Integer = ((19 * a) + 16) Mod 30
        Dim e As Integer = ((2 * c) + (4 * b) + (6 * d)) Mod 7
        Dim f As Integer = ((19 * a) + 16) Mod 30
        Dim g As Integer = f + e + 3
        ' g runs from 3 to 38, so the date falls between April 3 and May 8. For 2024: d=26,
        ' e=6, g=35, giving May 5.
        Dim month As Integer = If(g > 30, 5, 4)
        Dim day As Integer = If(g > 30, g - 30, g)

        FromYear = {year, month, day}
    End Function


End Class
