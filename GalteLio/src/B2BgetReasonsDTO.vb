''' <summary>
''' A one-field request and a status/message result listing reason codes with descriptions.
''' </summary>
Public Class B2BgetReasonsDTO
    Public Property cPropertyId As String
End Class

Public Class B2BgetReasonsResultDTO
    Public Property status As String
    Public Property message As String
    ''' <summary>
    ''' Starts as an empty list, so iterating needs no null check.
    ''' </summary>
    Public Property data As List(Of getReasonsResultData) = New List(Of getReasonsResultData)
End Class

Public Class getReasonsResultData
    Public Property ReasonCode As String
    Public Property ReasonDescription As String
End Class
