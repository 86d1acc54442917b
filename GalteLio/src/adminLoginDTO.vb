' Carries property, admin ID and password strings, the same three fields as AdminLoginPar.
Imports R_Common

Public Class adminLoginDTO
    Public Property CPROPERTY_ID As String
    Public Property CADMIN_ID As String
    Public Property CPASSWORD As String
End Class
