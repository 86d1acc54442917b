''' <summary>
''' Five strings: a change type, a property, an admin ID, and the old and new passwords.
''' </summary>
Public Class changeAdminPasswordDTO
    Public Property CCHANGE_TYPE As String
    Public Property CPROPERTY_ID As String
    Public Property CADMIN_ID As String
    Public Property COLD_PASSWORD As String
    Public Property CNEW_PASSWORD As String
End Class
