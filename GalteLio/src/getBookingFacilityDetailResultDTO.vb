''' <summary>
''' Carries one facility booking's details as plain auto-properties with no logic, validation or
''' defaults, so any consistency between fields (such as the amounts, or a status code and its
''' description text) rests on whoever fills the object. Property name prefixes match the declared
''' types: C marks String, L Boolean, I Integer, N Decimal and D DateTime. Booking, check-in and
''' reference dates and times are held as strings, while only the update and create stamps are
''' DateTime values. Fields run from identifiers and guest contact data through facility, counts and
''' payment amounts to status and audit details.
''' </summary>
Public Class getBookingFacilityDetailResultDTO

    Public Property CPROPERTY_ID As String 'TC001

    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CBOOKING_NO As String
    Public Property LTENANT As Boolean
    Public Property CTENANT_ID As String
    Public Property CCUSTOMER_NAME As String
    Public Property CUNIT_ID As String
    Public Property CGUEST_NAME As String
    Public Property CGUEST_PHONE_NO As String
    Public Property CGUEST_ADDRESS As String
    Public Property CGUEST_CITY As String
    Public Property CGUEST_ZIP_CODE As String
    Public Property CBOOKING_EMAIL_ADDRESS As String
    Public Property CBOOKED_BY As String
    Public Property CFACILITY_CODE As String
    Public Property CFACILITY_NAME As String
    Public Property CVENUE_CODE As String
    Public Property CVENUE_NAME As String
    Public Property CBOOKING_DATE As String

    Public Property ITOTAL_PERSON As Integer
    Public Property IMAX_PERSON As Integer

    Public Property CPAYMENT_TYPE As String
    Public Property CPAYMENT_TYPE_DESC As String
    Public Property NBOOKING_FEE As Decimal
    Public Property NVAT_AMOUNT As Decimal
    Public Property NTOTAL_BOOKING_FEE As Decimal
    Public Property CVA_CODE As String

    Public Property CCHECK_IN_DATE As String
    Public Property CCHECK_IN_TIME As String
    Public Property CCHECK_IN_BY As String
    Public Property CBOOKING_STATUS As String
    Public Property CBOOKING_STATUS_DESC As String
    Public Property CPAYMENT_STATUS As String
    Public Property CPAYMENT_STATUS_DESC As String
    Public Property CTRANSACTION_STATUS As String
    Public Property CCANCEL_REASON As String

    Public Property CDESCRIPTION As String
    Public Property LPAYMENT_FOR_TENANT As Boolean
    Public Property CUPDATE_BY As String
    Public Property DUPDATE_DATE As DateTime
    Public Property CCREATE_BY As String
    Public Property DCREATE_DATE As DateTime
    'Microservice Tambahan
    Public Property CBOOKING_TIME As String
    Public Property CCHECKOUT_URL As String
    Public Property LNEED_PAYMENT As Boolean
    Public Property CPAYMENT_METHOD As String

    Public Property LFACILITY_RULES As Boolean

End Class
