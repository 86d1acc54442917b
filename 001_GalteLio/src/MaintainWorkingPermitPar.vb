Public Class MaintainWorkingPermitPar
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
    Public Property CUNIT_TYPE As String
    Public Property CTENANT_ID As String
    Public Property CPIC_NAME As String
    Public Property CPHONE_NO As String
    Public Property CWORK_SCH_DATE_FROM As String
    Public Property CWORK_SCH_DATE_TO As String
    Public Property CWORK_SCH_TIME_FROM As String
    Public Property CWORK_SCH_TIME_TO As String
    Public Property CVENDOR_NAME As String
    Public Property CVENDOR_PIC As String
    Public Property CVENDOR_PHONE_NO As String
    Public Property CTERMCONDITION As String
    Public Property CTRANSACTION_STATUS As String
    Public Property COVT_FOR As String
    Public Property COVT_ZONE As String
    Public Property CACTION As String
    Public Property OWORKING_LIST As List(Of WorkingList)
    Public Property COVT_DESC As String
End Class

''' <summary>
''' One work item of the permit; a row of the RDT_WORKING_LIST table variable.
''' </summary>
Public Class WorkingList
    Public Property ISEQ_NO As Integer
    Public Property CWORK_ITEM_LIST As String
    Public Property IQTY As Integer
    Public Property CDESCRIPTION As String
End Class
