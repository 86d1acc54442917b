''' <summary>
''' Two plain string holders: one keeps a message, the other three identifiers.
''' </summary>
Public Class getB2BPublicResultData
    Public Property Message As String
End Class
Public Class B2BsetTokenPlayerNotifDTO
    Public Property UsrId As String
    Public Property CoID As String
    Public Property playerID As String
End Class
