''' <summary>
''' Holds three String properties, identical in name and type to getValidatePackageInResultDTO.
''' </summary>
Public Class getValidateDetailPackageInResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
End Class
