Imports System.Web.Http
Imports R_AuthProviderCommon.Attributes

''' <summary>
'''  AuthProvider method for generate token
''' </summary>
<OverrideAuthorization()>
Public Class AuthController
    Inherits ApiController

    ''' <summary>
    ''' Method for generate token
    ''' </summary>
    <HttpPost()>
    <HMACAuthentication()>
    Public Function Token(<FromBody()> auth As String) As R_AuthProviderCommon.DTOs.R_AuthTokenDTO

        ' The posted auth value is never read here; the token comes solely from R_GenerateJWT.
        Token = R_AuthProviderCommon.Helpers.R_AuthHelper.R_GenerateJWT()

    End Function

End Class
