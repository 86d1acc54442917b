' Request object whose only field is a property ID string.
Option Strict On
Public Class getClientSecretDTO
    Public Property CPROPERTY_ID As String
End Class
