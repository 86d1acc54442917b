Public Class B2BgetPublicResultDTO
    Public Property status As String
    Public Property message As String
    Public Property data As getB2BPublicResultData
End Class

Public Class B2BrequestTokenSaktiResultDTO
    Public Property status As String
    Public Property message As String
    ' Nothing reads it and its shape is not known: kept as the partner sends it.
    Public Property data As Object
End Class
