' Holds an admin sign-in result: a token, identity and contact strings, an active flag, and a
' download URL.
Imports R_Common

Public Class RSP_BP_ADMIN_LOGIN_DTO
    Public Property CTOKEN As String
    Public Property CPROPERTY_ID As String
    Public Property CADMIN_ID As String
    Public Property CADMIN_NAME As String
    Public Property CEMAIL_ADDRESS As String
    ''' <summary>
    ''' LACTIVE is a Boolean, so it reads False when unset.
    ''' </summary>
    Public Property LACTIVE As Boolean
    Public Property CCOMPANY_ID As String
    Public Property CDOWNLOAD_URL As String
End Class
