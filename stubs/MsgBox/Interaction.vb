' Console stand-in for MsgBox, which needs Windows Forms and throws PlatformNotSupportedException on
' Linux. src/SQLDataProvider.vbproj compiles this file into the library, where this module of the
' library's namespace is found before Microsoft.VisualBasic.Interaction.MsgBox.
' It prints the prompt; a Yes/No question reads the answer from standard input (anything but yes is No).
Friend Module Interaction
    Friend Function MsgBox(prompt As Object) As MsgBoxResult
        Console.WriteLine(prompt)
        Return MsgBoxResult.Ok
    End Function

    Friend Function MsgBox(prompt As Object, buttons As MsgBoxStyle) As MsgBoxResult
        Console.Write(prompt & " (yes/no) ")
        Return If(String.Equals(Console.ReadLine()?.Trim, "yes", StringComparison.OrdinalIgnoreCase), MsgBoxResult.Yes, MsgBoxResult.No)
    End Function
End Module
