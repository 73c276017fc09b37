Imports System.Data.Common


''' <summary>
''' No constructor, so strings start as Nothing and v as 0.
''' </summary>
Class sobj
    Property o As String
    'database object name
    Property f As String
    'database object required validation
    Property v As Integer
    'database object parent Name
    Property Parent As String
End Class
