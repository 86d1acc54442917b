''' <summary>
''' Groups the input for one facility booking: property, tenant or guest details, facility and
''' venue, fee amounts and a list of time slots built from BookingTimeList. Dates stay as strings
''' here, while fees are Decimal and the person count is Integer.
''' </summary>
Public Class maintainBookingFacilityDTO
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CBOOKING_NO As String
    Public Property LTENANT As Boolean
    Public Property CTENANT_ID As String
    Public Property CUNIT_ID As String
    Public Property CGUEST_NAME As String
    Public Property CGUEST_PHONE_NO As String
    Public Property CGUEST_ADDRESS As String
    Public Property CGUEST_CITY As String
    Public Property CGUEST_ZIP_CODE As String
    Public Property CBOOKING_EMAIL_ADDRESS As String
    Public Property CBOOKED_BY As String
    Public Property CFACILITY_CODE As String
    Public Property CVENUE_CODE As String
    Public Property CBOOKING_DATE As String
    Public Property ITOTAL_PERSON As Integer
    Public Property CPAYMENT_TYPE As String
    Public Property NBOOKING_FEE As Decimal
    Public Property NVAT_AMOUNT As Decimal
    Public Property CDESCRIPTION As String
    Public Property CACTION As String
    Public Property CUSER_LOGIN_ID As String
    ''' <summary>
    ''' Stays Nothing until it is assigned, so code reading it must check before looping over the
    ''' slots.
    ''' </summary>
    Public Property CBOOKING_TIME_LIST As List(Of BookingTimeList)
End Class

Public Class BookingTimeList
    Public Property ISEQ_NO As Integer
    Public Property CBOOKING_START_TIME As String
    Public Property CBOOKING_END_TIME As String
End Class
