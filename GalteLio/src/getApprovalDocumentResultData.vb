''' <summary>
''' Shapes one approval document as nested plain objects: a header identifying the transaction,
''' lists of source numbers, approver statuses and line items, a money summary, and the current
''' approver's replacement details. Nothing here computes or validates values; totals, statuses and
''' dates are held exactly as assigned. Lists and nested objects are not initialized, so each is
''' Nothing until set, while Decimal fields default to zero.
''' </summary>
Public Class getApprovalDocumentResultData
    Public Property header As getApprovalDocumentResultHeader
    ''' <summary>
    ''' Each entry holds only one source transaction number.
    ''' </summary>
    Public Property prSources As List(Of getApprovalDocumentResultDataprSources)
    Public Property approverStatuses As List(Of getApprovalDocumentResultApproverStatuses)
    Public Property itemDetails As List(Of getApprovalDocumentResultItemDetails)
    Public Property summary As getApprovalDocumentResultSummary
    Public Property approver As getApprovalDocumentResultApprover
End Class

Public Class getApprovalDocumentResultHeader
    Public Property CompanyID As String
    Public Property DepartmentCode As String
    Public Property DepartmentName As String
    Public Property TransactionType As String
    Public Property SubTransactionType As String
    Public Property TransactionTypeName As String
    Public Property TransactionNumber As String
    ''' <summary>
    ''' Held as text, unlike the approver date, so no date parsing happens here.
    ''' </summary>
    Public Property ReferenceDate As String
    Public Property TransactionStatusID As String
    Public Property TransactionStatusName As String
    Public Property TransactionDescription As String
    Public Property VendorID As String
    Public Property VendorName As String
    Public Property CreatedByUserID As String
    Public Property CreatedByUserName As String
End Class

Public Class getApprovalDocumentResultDataprSources
    Public Property FromTransactionNumber As String
End Class

Public Class getApprovalDocumentResultApproverStatuses
    Public Property ApproverID As String
    Public Property ApproverName As String
    Public Property ApproverStatusID As String
    Public Property ApproverStatusName As String
    Public Property ActualApproverID As String
    Public Property ActualApproverName As String
    ''' <summary>
    ''' Nullable, so an entry can hold no date instead of the DateTime default.
    ''' </summary>
    Public Property ActualApproverApproveDate As Nullable(Of DateTime)
    Public Property Note As String
End Class

Public Class getApprovalDocumentResultItemDetails
    Public Property ItemType As String
    Public Property ItemName As String
    Public Property ItemDescription As String
    Public Property ItemHeadingTo As String
    Public Property ItemHeadingToID As String
    Public Property ItemHeadingToName As String
    Public Property ItemRequiredDate As String
    ''' <summary>
    ''' Quantities and money values are Decimal, which avoids binary floating-point rounding.
    ''' </summary>
    Public Property ItemQuantity As Decimal
    Public Property ItemMeasurementUnit As String
    Public Property ItemPriceForEachQuantity As Decimal
    Public Property ItemSubTotalPrice As Decimal
    Public Property ItemDiscountAmount As Decimal
    ''' <summary>
    ''' The percentage is text while the matching amount is Decimal; nothing here keeps the two
    ''' consistent.
    ''' </summary>
    Public Property ItemDiscountPercentage As String
    Public Property ItemOtherTax As Decimal
    ''' <summary>
    ''' No relation to quantity, price, discount or tax is enforced by this class.
    ''' </summary>
    Public Property ItemTotalPrice As Decimal
End Class

Public Class getApprovalDocumentResultSummary
    Public Property TransactionSubTotalAmount As Decimal
    Public Property TransactionSummaryDiscountPercentage As String
    Public Property TransactionSummaryDiscountAmount As Decimal
    Public Property TransactionGrossAmount As Decimal
    Public Property TransactionAddOnAmount As Decimal
    ''' <summary>
    ''' The totals before and including PPN are separate fields; neither is derived from the other
    ''' here.
    ''' </summary>
    Public Property TransactionTotalBeforePPN As Decimal
    Public Property TransactionTotalIncludePPN As Decimal
    ''' <summary>
    ''' As with discounts, the percentage is text and the amount is Decimal.
    ''' </summary>
    Public Property TransactionDownPaymentPercentage As String
    Public Property TransactionDownPaymentAmount As Decimal
End Class

Public Class getApprovalDocumentResultApprover
    Public Property ReplacementApproverID As String
    Public Property ReplacementApproverName As String
    ''' <summary>
    ''' Shares its name with the ReplacementForID field of the reject request.
    ''' </summary>
    Public Property ReplacementForID As String
    Public Property ReplacementForName As String
    Public Property TransactionApproverStatusID As String
    Public Property TransactionApproverStatusName As String
End Class
