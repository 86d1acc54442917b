''' <summary>
''' Request and nested result for approval document histories. The request filters by transaction
''' and subtransaction type and passes FilterOrderByDate as text.
''' </summary>
Public Class B2BgetApprovalDocumentHistoriesDTO
    Public Property UsrId As String
    Public Property CoID As String
    Public Property FilterTrTyp As String
    Public Property FilterStrTyp As String
    Public Property FilterOrderByDate As String
End Class

''' <summary>
''' Same envelope shape as the pending-documents result: a status, a message and a data object that
''' is Nothing until set.
''' </summary>
Public Class B2BgetApprovalDocumentHistoriesResultDTO
    Public Property status As String
    Public Property message As String
    Public Property data As getApprovalDocumentHistoriesResultData
End Class

Public Class getApprovalDocumentHistoriesResultData
    Public Property filter As getApprovalDocumentHistoriesResultFilter
    Public Property headers As List(Of getApprovalDocumentHistoriesResultHeaders)
End Class

''' <summary>
''' The filter count here is also text and needs parsing before numeric use.
''' </summary>
Public Class getApprovalDocumentHistoriesResultFilter
    Public Property FilterFlag As String
    Public Property CountOfFilter As String
    Public Property FilterTransactionType As String
    Public Property FilterSubTransactionType As String
End Class
