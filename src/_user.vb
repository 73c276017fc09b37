Imports Objects

Public Class _user
    ''' <summary>
    ''' The user of a token from Login: License and Guid come from its claims, the language and
    ''' sidebar ids from the caller.
    ''' </summary>
    Public Shared Function GetUser(info As UserDto) As User
        Return New User With {
            .Token = info.Token,
            .License = _data.GetClaimValue(info.Token, "License"),
            .Guid = _data.GetClaimValue(info.Token, "Guid"),
            .Language = info.Language,
            .Sidebar = info.Sidebar
        }
    End Function
End Class
