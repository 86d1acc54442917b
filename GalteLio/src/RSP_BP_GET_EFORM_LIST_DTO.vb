''' <summary>
''' Holds one row of an e-form list result, carrying property, transaction, tenant, vendor,
''' approval, location and paging data as auto-implemented properties with no logic. Most values are
''' Strings, so statuses, dates and times travel as text. Only the create and update stamps are
''' Date, LREAD is Boolean and the two paging fields are Integer.
''' </summary>
Public Class RSP_BP_GET_EFORM_LIST_DTO

    Public Property CPROPERTY_ID As String
    Public Property CPROPERTY_NAME As String
    Public Property CTRANSACTION_CODE As String
    Public Property CTRANSACTION_NAME As String
    ''' <summary>
    ''' Reference and schedule dates are Strings, so their text format is whatever the data source
    ''' returns; nothing here parses them.
    ''' </summary>
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
    Public Property CTENANT_ID As String
    Public Property CTENANT_PHONE_NO As String
    Public Property CPIC_NAME As String
    Public Property CPHONE_NO As String
    ''' <summary>
    ''' Each status code has a matching _DESC text field, and nothing here keeps the code and its
    ''' description in step.
    ''' </summary>
    Public Property CTRANSACTION_STATUS As String
    Public Property CTRANSACTION_STATUS_DESC As String
    Public Property CWORKING_STATUS As String
    Public Property CWORKING_STATUS_DESC As String
    Public Property CTERMCONDITION As String
    ''' <summary>
    ''' The work schedule is split into separate date and time strings, and nothing here combines or
    ''' checks them.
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
    Public Property CAPPROVED_BY_NAME As String
    ''' <summary>
    ''' Approval and acknowledgement dates are Strings, unlike DCREATE_DATE, so they can be empty
    ''' where the Date fields cannot.
    ''' </summary>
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
    Public Property CCREATE_BY As String
    ''' <summary>
    ''' Date cannot be Nothing; an unfilled create or update date reads as Date.MinValue rather than
    ''' empty.
    ''' </summary>
    Public Property DCREATE_DATE As Date
    Public Property CUPDATE_BY As String
    Public Property DUPDATE_DATE As Date
    ''' <summary>
    ''' An unset LREAD reads as False.
    ''' </summary>
    Public Property LREAD As Boolean
    ''' <summary>
    ''' Paging values repeat on every row and read as 0 when unset.
    ''' </summary>
    Public Property IPAGE As Integer
    Public Property IROW_PER_PAGE As Integer

    Public Property CBUILDING_ID As String

    Public Property CBUILDING_NAME As String

    Public Property CFLOOR_ID As String

    Public Property CFLOOR_NAME As String

    Public Property CUNIT_ID As String

    Public Property CUNIT_TYPE As String

    Public Property CUNIT_TYPE_NAME As String

    Public Property CAGGREEMENT_NO As String

    Public Property CSTRATA_STATUS As String

    Public Property CLEASE_STATUS As String

    Public Property CSTORAGE_ID As String

    ''' <summary>
    ''' CAPPROVAL_STATUS has no paired description field, unlike the transaction and working
    ''' statuses.
    ''' </summary>
    Public Property CAPPROVAL_STATUS As String
End Class
