''' <summary>
''' Parameters for an e-form admin request: property, login user, language and form QR code.
''' </summary>
Public Class GetEformAdminPar
    Public Property CPROPERTY_ID As String
    Public Property CUSER_LOGIN_ID As String
    Public Property CLANGUAGE_ID As String
    Public Property CFORM_QR_CODE As String
End Class
