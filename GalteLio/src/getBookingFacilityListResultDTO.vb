' Carries one booking facility record as plain auto-implemented properties with no logic, covering
' booking, facility, venue, customer, fee, payment and audit fields.
Option Strict On
Public Class getBookingFacilityListResultDTO
    Public Property IPAGE As Integer
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    ''' <summary>
    ''' Reference date, booking date and booking time are strings, unlike the DateTime audit stamps
    ''' below, so this class does not check or convert their format.
    ''' </summary>
    Public Property CREFERENCE_DATE As String
    Public Property CBOOKING_NO As String
    Public Property CFACILITY_CODE As String
    Public Property CFACILITY_NAME As String
    Public Property CVENUE_CODE As String
    Public Property CVENUE_NAME As String
    Public Property CBOOKING_DATE As String
    ''' <summary>
    ''' Booking and payment statuses each come as a code with a separate description, and nothing
    ''' here keeps the two consistent.
    ''' </summary>
    Public Property CBOOKING_STATUS As String
    Public Property CBOOKING_STATUS_DESC As String
    Public Property LTENANT As Boolean
    Public Property CCUSTOMER_NAME As String
    ''' <summary>
    ''' Fee and VAT use Decimal, which avoids binary floating-point rounding on money values.
    ''' </summary>
    Public Property NBOOKING_FEE As Decimal
    Public Property NVAT_AMOUNT As Decimal
    Public Property CUNIT_ID As String
    Public Property CPAYMENT_STATUS As String
    Public Property CPAYMENT_STATUS_DESC As String
    Public Property CSTORAGE_ID As String
    Public Property CUPDATE_BY As String
    Public Property DUPDATE_DATE As DateTime
    Public Property CCREATE_BY As String
    Public Property DCREATE_DATE As DateTime
    Public Property ITOTAL_PERSON As Integer
    Public Property CBOOKING_TIME As String
    Public Property LPAYMENT_FOR_TENANT As Boolean
    Public Property CVA_CODE As String
End Class
