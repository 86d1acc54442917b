''' <summary>
''' Holds one slot row as plain auto-properties with no validation, so the schedule date and times
''' stay strings in whatever format the producer supplies, and any ordering done on them is textual
''' unless they are parsed first.
''' </summary>
Public Class getFacilityAvailableSlotResultDTO
    Public Property CPROPERTY_ID As String
    Public Property CFACILITY_CODE As String
    Public Property CVENUE_CODE As String
    Public Property CSCHEDULE_DATE As String
    ''' <summary>
    ''' ISEQ_NO is Long here but Integer in getEformReportListResultDTO, so copying a value from
    ''' here into that class needs a narrowing conversion, which overflows above Integer.MaxValue.
    ''' </summary>
    Public Property ISEQ_NO As Long
    Public Property CSCH_START_TIME As String
    Public Property CSCH_END_TIME As String
    ''' <summary>
    ''' A Decimal defaults to 0 when not set, so a zero here cannot be told apart from a value that
    ''' was never filled.
    ''' </summary>
    Public Property NCURRENT_CAPACITY As Decimal
End Class

''' <summary>
''' Shares the property and facility fields with the slot result class. The venue field is named
''' CCVENUE_CODE and the date is CBOOKING_DATE, so mapping by property name will not pair those
''' fields with the result's.
''' </summary>
Public Class getFacilityAvailableSlotDTO
    Public Property CPROPERTY_ID As String
    Public Property CFACILITY_CODE As String
    Public Property CCVENUE_CODE As String
    Public Property CBOOKING_DATE As String
End Class

''' <summary>
''' Pairs an image identifier with its URL data, both as strings that stay Nothing when unset.
''' </summary>
Public Class getFacilityRulesImgIdURLList
    Public Property CIMAGE_ID As String
    Public Property CURL_DATA As String
End Class

''' <summary>
''' A wide, flat row of String and Integer fields where every date and time is a String, so nothing
''' here validates or orders them and unset text fields remain Nothing rather than empty.
''' </summary>
Public Class getEformReportListResultDTO
    Public Property CTRANSACTION_STATUS_DESC As String
    Public Property CWORKING_STATUS_DESC As String

    Public Property CTRANSACTION_NAME As String
    Public Property CPROPERTY_NAME As String
    Public Property CUNIT_TYPE As String
    Public Property CTENANT_ID As String
    Public Property CPIC_NAME As String
    Public Property CPHONE_NO As String
    Public Property CTRANSACTION_STATUS As String
    Public Property CTRANSACTION_STATUS_NAME As String
    Public Property CREJECT_REASON As String
    Public Property CWORKING_STATUS As String
    Public Property CWORKING_STATUS_NAME As String
    Public Property CTERMCONDITION As String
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
    Public Property CACKNOWLEDGED_BY_DATE As String
    Public Property CACKNOWLEDGED_BY_GM_NAME As String
    Public Property CACKNOWLEDGED_BY_GM_DATE As String
    Public Property CTENANT_NAME As String
    Public Property CTENANT_APPR_DATE As String
    Public Property COVT_FOR As String
    Public Property COVT_FOR_NAME As String
    Public Property COVT_ZONE As String
    Public Property COVT_DESC As String
    Public Property CFORM_QR_CODE As String
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
    Public Property ISEQ_NO As Integer
    Public Property CWORK_ITEM_LIST As String
    Public Property IQTY As Integer
    Public Property CDESCRIPTION As String
    ''' <summary>
    ''' These seven Integer properties default to 0 when not assigned, so a consumer summing or
    ''' showing them sees 0 rather than a missing value.
    ''' </summary>
    Public Property IDRAFT As Integer
    Public Property IOPEN As Integer
    Public Property IINPROGRESS As Integer
    Public Property IAPPROVED As Integer
    Public Property ICLOSED As Integer
    Public Property IREJECTED As Integer
    Public Property ICANCELLED As Integer
    Public Property CUNIT_TYPE_NAME As String
    Public Property CDESCRIPTION_BY As String
    Public Property CAPPROVER_NAME As String
    Public Property CPOSITION_NAME As String
    Public Property CASSIGNMENT_DATE As String
    Public Property CUNIT_ID As String
    Public Property CSTORAGE_ID As String
    Public Property CURL_DATA As String
    ''' <summary>
    ''' ISEQUENCE is separate from ISEQ_NO, and nothing in this class ties their values together.
    ''' </summary>
    Public Property ISEQUENCE As Integer
    Public Property CUSER_NAME As String
    Public Property CAPPROVAL_STATUS As String

End Class
