''' <summary>
''' Holds three String properties; getValidateDetailPackageInDTO repeats them and adds
''' CREFERENCE_NO.
''' </summary>
Public Class getValidatePackageInDTO
    Public Property CPROPERTY_ID As String
    Public Property CUNIQUE_CODE As String
    Public Property CPOSITION_NAME As String
End Class
