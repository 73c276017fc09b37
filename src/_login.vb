Imports System.Security.Claims
Imports System.IdentityModel.Tokens.Jwt
Imports Microsoft.IdentityModel.Tokens

Public Class _login
    ''' <summary>
    ''' Holds fixed token parameters; Login creates a fresh instance per call, so these defaults are
    ''' the values every token uses.
    ''' </summary>
    Public Class JwtSettings
        Public Property key As String = "<YOUR-JWT-SIGNING-KEY-PLACEHOLDER>"
        Public Property Audience As String = "http://localhost:5001"
        Public Property Issuer As String = "http://localhost:7001"
        ''' <summary>
        ''' Expiry is DateTime.Now plus this many minutes, so a token issued at 10:00 stops being
        ''' valid at 10:02.
        ''' </summary>
        Public Property ValidityInMinutes As Integer = 2 ' Token validity period (2 minutes)
        Public Property RefreshTokenValidityInDays As Integer = 7
        ''' <summary>
        ''' No connection is opened with this here; Login copies it verbatim into the token's
        ''' "Redis" claim.
        ''' </summary>
        Public Property RedisConnection As String = "127.0.0.1:5002"
        ''' <summary>
        ''' Aes256KW wraps the content key with this string's UTF-8 bytes, which must come to
        ''' exactly 32 bytes (256 bits), or token creation throws and Login returns an empty string.
        ''' </summary>
        Public Property EncryptionKey As String = "<YOUR-JWT-ENCRYPTION-KEY-HERE32>"
    End Class
    ' Method to generate token
    Public Shared Function Login(licensedto As Objects.LicenseDto) As String
        Dim token As String = ""
        Dim settings As New JwtSettings()
        ' A null licensedto or License, or a rejected key, throws inside this block and ends in
        ' the empty-string result below.
        Try
            ' Define Claims
            Dim claims = New Claim() {
             New Claim("Server", licensedto.License.Server),
             New Claim("DataBase", licensedto.License.DataBase),
             New Claim("Password", licensedto.License.Password),
             New Claim("License", licensedto.License.Guid),
             New Claim("Guid", licensedto.Guid),
             New Claim("Redis", settings.RedisConnection)
            }
            ' Create Security Token object, signed and encrypted, so the claims can't be read from it
            Dim securityToken = New JwtSecurityTokenHandler().CreateJwtSecurityToken(
                issuer:=settings.Issuer,
                audience:=settings.Audience,
                subject:=New ClaimsIdentity(claims),
                notBefore:=DateTime.Now,
                expires:=DateTime.Now.AddMinutes(settings.ValidityInMinutes),
                issuedAt:=DateTime.Now,
                signingCredentials:=New SigningCredentials(New SymmetricSecurityKey(System.Text.Encoding.UTF8.GetBytes(settings.key)), SecurityAlgorithms.HmacSha256),
                encryptingCredentials:=New EncryptingCredentials(New SymmetricSecurityKey(System.Text.Encoding.UTF8.GetBytes(settings.EncryptionKey)), SecurityAlgorithms.Aes256KW, SecurityAlgorithms.Aes128CbcHmacSha256)
            )

            ' Create token
            token = New JwtSecurityTokenHandler().WriteToken(securityToken)

            Return token
        Catch ex As Exception
            ' The failure detail goes only to the console, so callers must treat an empty string
            ' as a failed login.
            Console.Write(ex.ToString)
            Return ""
        End Try
    End Function
End Class
