''' <summary>
''' Row of RSP_BP_GET_EFORM_ADMIN. It puts the form's header fields (transaction, reference, unit,
''' tenant and working status) next to one work item, whose four fields mirror WorkingList.
''' </summary>
Public Class RSP_BP_GET_EFORM_ADMIN_DTO
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CTRANSACTION_NAME As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
    Public Property CUNIT_ID As String
    Public Property CTENANT_NAME As String
    Public Property CWORKING_STATUS As String
    Public Property CWORKING_STATUS_DESC As String
    Public Property ISEQ_NO As Integer
    Public Property CWORK_ITEM_LIST As String
    Public Property IQTY As Integer
    Public Property CDESCRIPTION As String
End Class
