Imports Objects

Public Class _disciplinary
    ''' <summary>
    ''' Disciplinary records are the dossier entries whose account is in info.Account ("5,-7"
    ''' style), with their documents when bit 1 of info.info is set.
    ''' </summary>
    Public Shared Function GetAll(ByVal info As DocumentDto) As List(Of Dossier)
        Return _dossier.GetAll(New DossierDto With {.Account = info.Account, .DocumentInfo = info.info})
    End Function
End Class
