''' <summary>
''' Plain data holders: a request with user and company IDs, and a status/message result carrying
''' three integer counts.
''' </summary>
Public Class B2BgetCountOfApprovalDocumentsDTO
    Public Property UsrId As String
    Public Property CoID As String
End Class

Public Class B2BgetCountOfApprovalDocumentsResultDTO
    Public Property status As String
    Public Property message As String
    ''' <summary>
    ''' Stays Nothing unless assigned, while the integer counts default to zero.
    ''' </summary>
    Public Property data As getCountOfApprovalDocumentsResultData
End Class

Public Class getCountOfApprovalDocumentsResultData
    Public Property CountOfPurchaseRequest As Integer
    Public Property CountOfPurchaseOrder As Integer
    Public Property CountOfUnreadDocument As Integer
End Class
