''' <summary>
''' Holds the request sent to approve a document, and the nested result returned when listing
''' documents for approval. The request carries user, company, department, transaction and
''' subtransaction type, reference, ReplacementForID and MNote, all as text. The result puts a
''' filter summary and a list of header rows under a status and a message.
''' </summary>
Public Class B2BapproveDocumentDTO
    Public Property UsrId As String
    Public Property CoId As String
    Public Property DeptCd As String
    Public Property TrTyp As String
    Public Property StrTyp As String
    Public Property RefNo As String
    Public Property ReplacementForID As String
    Public Property MNote As String
End Class

''' <summary>
''' Outer envelope. Status and message are plain strings, and data stays Nothing unless it is set,
''' so check it before reading filter or headers.
''' </summary>
Public Class B2BgetApprovalDocumentsResultDTO
    Public Property status As String
    Public Property message As String
    Public Property data As getApprovalDocumentsResultData
End Class

Public Class getApprovalDocumentsResultData
    Public Property filter As getApprovalDocumentsResultFilter
    Public Property headers As List(Of getApprovalDocumentsResultHeaders)
End Class

''' <summary>
''' CountOfFilter is a String, so any counting or arithmetic on it needs a parse first.
''' </summary>
Public Class getApprovalDocumentsResultFilter
    Public Property FilterFlag As String
    Public Property CountOfFilter As String
    Public Property FilterTransactionType As String
    Public Property FilterSubTransactionType As String
End Class

''' <summary>
''' Each header is one listed transaction. Every field is text except CreatedDate, a Date that is
''' Date.MinValue when never set.
''' </summary>
Public Class getApprovalDocumentsResultHeaders
    Public Property CompanyID As String
    Public Property DepartmentCode As String
    Public Property DepartmentName As String
    Public Property TransactionType As String
    Public Property SubTransactionType As String
    Public Property TransactionTypeName As String
    Public Property TransactionNumber As String
    Public Property ReferenceDate As String
    Public Property TransactionStatusID As String
    Public Property TransactionStatusName As String
    Public Property ReplacementApproverID As String
    Public Property ReplacementApproverName As String
    Public Property ReplacementForID As String
    Public Property ReplacementForName As String
    Public Property TransactionApproverStatusID As String
    Public Property TransactionApproverStatusName As String
    Public Property VendorID As String
    Public Property VendorName As String
    Public Property ReadStatus As String
    Public Property CreatedByUserID As String
    Public Property CreatedByUserName As String
    Public Property CreatedDate As Date
End Class
