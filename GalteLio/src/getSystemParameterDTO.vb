''' <summary>
''' Wraps one String property, CPROPERTY_ID, with no other members or logic.
''' </summary>
Public Class getSystemParameterDTO
    Public Property CPROPERTY_ID As String
End Class
