''' <summary>
''' Pairs a transaction status code with its display name, and carries no logic.
''' </summary>
Public Class getTransactionStatusListDTO
    Public Property TRANSACTION_STATUS_CODE As String
    Public Property TRANSACTION_STATUS_NAME As String
End Class
