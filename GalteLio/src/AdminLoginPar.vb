' Two parameter classes carry plain string fields, one for an admin sign-in and one for a password
' change, with no logic or validation.
Imports R_Common

Public Class AdminLoginPar
    Public Property CPROPERTY_ID As String
    Public Property CADMIN_ID As String
    Public Property CPASSWORD As String
End Class

Public Class ChangeAdminPasswordPar
    Public Property CCHANGE_TYPE As String
    Public Property CPROPERTY_ID As String
    Public Property CADMIN_ID As String
    Public Property COLD_PASSWORD As String
    Public Property CNEW_PASSWORD As String
End Class
