''' <summary>
''' Declares plain data-holding classes for an approval-document history exchange: a request shape
''' carrying company, department, transaction type, sub-type and reference number, and a result
''' envelope whose status and message wrap a data object. That data object groups one header, lists
''' of source numbers, approver statuses and item lines, and one summary of totals. The classes hold
''' no logic and share no state; each property is auto-implemented, so nothing is filled in until a
''' caller assigns it, and object and list members stay Nothing until then. A second header shape
''' adds created and action dates as Date values and drops the description.
''' </summary>
Public Class getApprovalDocumentHistoriesResultHeaders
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
    Public Property VendorID As String
    Public Property VendorName As String
    Public Property CreatedByUserID As String
    Public Property CreatedByUserName As String
    ''' <summary>
    ''' CreatedDate and ActionDate are non-nullable Date, so an unassigned value reads as
    ''' Date.MinValue rather than Nothing, unlike ReferenceDate, which is kept as a String.
    ''' </summary>
    Public Property CreatedDate As Date
    Public Property ActionDate As Date
End Class
Public Class B2BgetApprovalDocumentHistoryDTO
    ''' <summary>
    ''' Request fields keep their short names as they stand; all are strings, so no format or length
    ''' is checked here.
    ''' </summary>
    Public Property CoId As String
    Public Property DeptCd As String
    Public Property TrTyp As String
    Public Property StrTyp As String
    Public Property RefNo As String
End Class
Public Class B2BgetApprovalDocumentHistoryResultDTO
    Public Property status As String
    Public Property message As String
    ''' <summary>
    ''' data is Nothing unless assigned, so readers should check status or data before reaching into
    ''' header, lists or summary.
    ''' </summary>
    Public Property data As getApprovalDocumentHistoryResultData
End Class
Public Class getApprovalDocumentHistoryResultData
    Public Property header As getApprovalDocumentHistoryResultHeader
    ''' <summary>
    ''' Each list is Nothing until assigned rather than empty, so a loop over it without a check
    ''' throws.
    ''' </summary>
    Public Property prSources As List(Of getApprovalDocumentHistoryResultprSources)
    Public Property approverStatuses As List(Of getApprovalDocumentHistoryResultApproverStatuses)
    Public Property itemDetails As List(Of getApprovalDocumentHistoryResultItemDetails)
    Public Property summary As getApprovalDocumentHistoryResultSummary
End Class
Public Class getApprovalDocumentHistoryResultHeader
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
    Public Property TransactionDescription As String
    Public Property VendorID As String
    Public Property VendorName As String
    Public Property CreatedByUserID As String
    Public Property CreatedByUserName As String
End Class
Public Class getApprovalDocumentHistoryResultprSources
    ''' <summary>
    ''' Holds only the number of a transaction this document was created from.
    ''' </summary>
    Public Property FromTransactionNumber As String
End Class
Public Class getApprovalDocumentHistoryResultApproverStatuses
    Public Property ApproverID As String
    Public Property ApproverName As String
    Public Property ApproverStatusID As String
    Public Property ApproverStatusName As String
    Public Property ActualApproverID As String
    Public Property ActualApproverName As String
    ''' <summary>
    ''' Nullable so an approver with no approval date yet is represented by Nothing, where a plain
    ''' Date would default to Date.MinValue.
    ''' </summary>
    Public Property ActualApproverApproveDate As Nullable(Of Date)
    Public Property Note As String
End Class
Public Class getApprovalDocumentHistoryResultItemDetails
    Public Property ItemType As String
    Public Property ItemName As String
    Public Property ItemDescription As String
    Public Property ItemHeadingTo As String
    Public Property ItemHeadingToID As String
    Public Property ItemHeadingToName As String
    Public Property ItemRequiredDate As String
    ''' <summary>
    ''' Quantities and money use Decimal to avoid binary rounding, but the discount percentage
    ''' beside them is a String, so arithmetic on it needs parsing first.
    ''' </summary>
    Public Property ItemQuantity As Decimal
    Public Property ItemMeasurementUnit As String
    Public Property ItemPriceForEachQuantity As Decimal
    Public Property ItemSubTotalPrice As Decimal
    Public Property ItemDiscountAmount As Decimal
    Public Property ItemDiscountPercentage As String
    Public Property ItemOtherTax As Decimal
    Public Property ItemTotalPrice As Decimal
End Class
Public Class getApprovalDocumentHistoryResultSummary
    Public Property TransactionSubTotalAmount As Decimal
    ''' <summary>
    ''' Percentages here are Strings, while the amounts are Decimal and read as 0 when unassigned.
    ''' </summary>
    Public Property TransactionSummaryDiscountPercentage As String
    Public Property TransactionSummaryDiscountAmount As Decimal
    Public Property TransactionGrossAmount As Decimal
    Public Property TransactionAddOnAmount As Decimal
    Public Property TransactionTotalBeforePPN As Decimal
    Public Property TransactionTotalIncludePPN As Decimal
    Public Property TransactionDownPaymentPercentage As String
    Public Property TransactionDownPaymentAmount As Decimal
End Class
Public Class B2BgetApprovalDocumentResultDTO
    Public Property status As String
    Public Property message As String
    ''' <summary>
    ''' Same status, message and data envelope as the history result, but with a different data
    ''' type.
    ''' </summary>
    Public Property data As getApprovalDocumentResultData
End Class
