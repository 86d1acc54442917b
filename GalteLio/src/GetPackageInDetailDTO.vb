''' <summary>
''' Holds a property ID and a reference number, both as strings.
''' </summary>
Public Class getPackageInDetailDTO
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
End Class
