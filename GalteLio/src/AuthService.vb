' Supplies client secrets to the auth provider by implementing its service interface and passing
' each lookup to a new AuthCls instance.
Imports R_AuthProviderBack

Public Class AuthService
    Implements R_AuthProviderCommon.Interfaces.R_IAuthService

#Region "Public Functions"
    Public Function GetClientSecret(pcClientId As String) As String Implements R_AuthProviderCommon.Interfaces.R_IAuthService.GetClientSecret
        Dim loAuth As New AuthCls()
        Return loAuth.GetClientSecretKey(pcClientId)
    End Function
#End Region

End Class
