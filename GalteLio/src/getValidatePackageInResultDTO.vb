''' <summary>
''' Holds the same three String properties as getValidateDetailPackageInResultDTO, without logic.
''' </summary>
Public Class getValidatePackageInResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
End Class
