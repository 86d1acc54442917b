Public Class getEFormListResultDTO
    ''' <summary>
    ''' This is the only Integer; nothing here checks its range, and it is 0 when never assigned.
    ''' </summary>
    Public Property IPAGE As Integer
    Public Property CPROPERTY_ID As String
    Public Property CPROPERTY_NAME As String
    Public Property CTRANSACTION_CODE As String
    Public Property CTRANSACTION_NAME As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
    Public Property CUNIT_TYPE As String
    Public Property CTENANT_ID As String
    Public Property CTENANT_PHONE_NO As String
    Public Property CPIC_NAME As String
    Public Property CPHONE_NO As String
    Public Property CTRANSACTION_STATUS As String
    ''' <summary>
    ''' The status code and its description are separate properties, so nothing in this class keeps
    ''' them consistent; the working-status pair below works the same way.
    ''' </summary>
    Public Property CTRANSACTION_STATUS_DESC As String
    Public Property CWORKING_STATUS As String
    Public Property CWORKING_STATUS_DESC As String
    Public Property CTERMCONDITION As String
    ''' <summary>
    ''' Schedule dates and times are plain strings, so any format is accepted and no parsing or
    ''' from/to ordering check happens here.
    ''' </summary>
    Public Property CWORK_SCH_DATE_FROM As String
    Public Property CWORK_SCH_DATE_TO As String
    Public Property CWORK_SCH_TIME_FROM As String
    Public Property CWORK_SCH_TIME_TO As String
    Public Property CVENDOR_NAME As String
    Public Property CVENDOR_PIC As String
    Public Property CVENDOR_PHONE_NO As String
    Public Property CSUBMITED_COMP_NAME As String
    Public Property CSUBMITTED_NAME As String
    Public Property CSUBMITTED_DATE As String
    Public Property CAPPROVED_BY_NAME As String
    Public Property CAPPROVED_BY_DATE As String
    Public Property CENGINEERING_NAME As String
    Public Property CENGINEER_APPR_DATE As String
    Public Property CACKNOWLEDGED_BY_NAME As String
    Public Property CACKNOWLEDGED_BY_GM_NAME As String
    Public Property CACKNOWLEDGED_BY_GM_DATE As String
    Public Property CTENANT_NAME As String
    Public Property CTENANT_APPR_DATE As String
    Public Property COVT_FOR As String
    Public Property COVT_ZONE As String
    Public Property COVT_DESC As String
    Public Property CREJECT_REASON As String
    Public Property CUSER_APPR_NOTES As String
    Public Property CBUILDING_ID As String
    Public Property CBUILDING_NAME As String
    Public Property CFLOOR_ID As String
    Public Property CFLOOR_NAME As String
    Public Property CUNIT_ID As String
    Public Property CUNIT_TYPE_NAME As String
    Public Property CAGGREEMENT_NO As String
    Public Property CSTRATA_STATUS As String
    Public Property CLEASE_STATUS As String
    ''' <summary>
    ''' False until something sets it.
    ''' </summary>
    Public Property LREAD As Boolean
    Public Property CSTORAGE_ID As String
    Public Property CCREATE_BY As String
    ''' <summary>
    ''' Unlike the string dates above, the audit timestamps are typed Date; an unassigned one holds
    ''' the default Date value, Date.MinValue.
    ''' </summary>
    Public Property DCREATE_DATE As Date
    Public Property CUPDATE_BY As String
    Public Property DUPDATE_DATE As Date
End Class
