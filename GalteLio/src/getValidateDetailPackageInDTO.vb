''' <summary>
''' Same fields as getValidatePackageInDTO plus CREFERENCE_NO, all plain String properties.
''' </summary>
Public Class getValidateDetailPackageInDTO
    Public Property CPROPERTY_ID As String
    Public Property CUNIQUE_CODE As String
    Public Property CPOSITION_NAME As String
    Public Property CREFERENCE_NO As String
End Class
