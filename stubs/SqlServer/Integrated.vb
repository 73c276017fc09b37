' Integrated security: LOGIN7 carries an SSPI token (SPNEGO around a Kerberos AP-REQ) in place of
' a user and password. GSSAPI checks it against the service key in the default keytab
' (/etc/krb5.keytab, which stubs/services.sh fills); Kerberos completes in this one leg.

Imports System.Net.Security

Module Integrated
    ' The client's principal when the token is good, else Nothing.
    Function Accept(token As Byte()) As String
        Using auth As New NegotiateAuthentication(New NegotiateAuthenticationServerOptions())
            Dim status As NegotiateAuthenticationStatusCode
            auth.GetOutgoingBlob(token, status)
            If status = NegotiateAuthenticationStatusCode.Completed Then Return auth.RemoteIdentity.Name
            Log($"integrated security: {status}")
            Return Nothing
        End Using
    End Function
End Module
