''' <summary>
''' Terms and conditions text for one property and transaction code, keyed like
''' GetTermAndConditionPar.
''' </summary>
Public Class RSP_BP_GET_TERM_CONDITION_DTO
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CTERMCONDITION As String
End Class
