''' <summary>
''' Carries one work permit request: property and tenant keys, contact persons, vendor details,
''' status, action and a work schedule split into separate date and time strings. Nothing here
''' checks that the from and to values form a valid range.
''' </summary>
Public Class maintainWorkingPermitDTO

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

    ''' <summary>
    ''' Holds the working list as a single String rather than a collection.
    ''' </summary>
    Public Property CWORKING_LIST As String
    Public Property COVT_DESC As String


End Class
