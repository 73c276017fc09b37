Imports SQLDataProvider

''' <summary>
''' Signs in to the services that stubs/services.sh starts, as the back end does: Login, User,
''' GetDB. The library keeps its state in modules, so every test shares this one sign-in.
''' </summary>
Friend Module Services
    Friend ReadOnly Provider As New DataProvider
    Friend ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "1433")
    Friend Const English As Integer = 50
    Private _user As Objects.User

    Friend Function SignIn() As Objects.User
        If _user Is Nothing Then
            Dim token As String = Provider.Login(New Objects.LicenseDto With {
                .Guid = "tests",
                .License = New Objects.License With {.Server = Server, .DataBase = "Payroll", .Guid = If(Environment.GetEnvironmentVariable("TEST_LICENSE"), "TESTS"),
                    .Password = If(Environment.GetEnvironmentVariable("SQLSTANDIN_PASSWORD"), "Stand1n-Pass")}})
            _user = Provider.User(New Objects.UserDto With {.Token = token, .Language = English})
            Provider.GetDB(_user)
        End If
        _data.User = _user
        Return _user
    End Function
End Module
