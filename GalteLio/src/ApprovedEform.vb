' Two parameter classes carry e-form actions. One submits a completed form with a work item list,
' a quantity and notes. The other records an approval decision with a status and a reject reason.
Imports R_Common

Public Class SubmitCompletedEformPar
    Public Property CPROPERTY_ID As String
    Public Property CUSER_LOGIN_ID As String
    Public Property CLANGUAGE_ID As String
    Public Property CTRANSACTION_CODE As String
    ''' <summary>
    ''' The reference date is a string, so its format is set by whatever code fills or reads it.
    ''' </summary>
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
    ''' <summary>
    ''' ISEQ_NO and IQTY are Integers, so an unset value reads as 0 rather than Nothing.
    ''' </summary>
    Public Property ISEQ_NO As Integer
    Public Property CWORK_ITEM_LIST As String
    Public Property IQTY As Integer
    Public Property CUSER_APPR_NOTES As String
End Class

Public Class ApproveEformProcessPar
    Public Property CPROPERTY_ID As String
    Public Property CUSER_LOGIN_ID As String
    Public Property CLANGUAGE_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
    Public Property CTRANSACTION_STATUS As String
    Public Property CREJECT_REASON As String
    Public Property CUSER_APPR_NOTES As String
End Class
