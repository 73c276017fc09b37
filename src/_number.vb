''' <summary>
''' IsOdd negates the Mod 2 test, so negative odd numbers count too.
''' </summary>
Module _number
    Function IsOdd(ByVal number As Integer) As Boolean
        Return Not IsEven(number)
    End Function

    Function IsEven(ByVal number As Integer) As Boolean
        Return number Mod 2 = 0
    End Function

End Module
