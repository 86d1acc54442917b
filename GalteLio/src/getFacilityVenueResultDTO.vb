''' <summary>
''' Holds one venue record: codes, a name, an integer maximum person count, active and
''' sequential-booking-time flags, and create and update audit values. IMAX_PERSON is zero until it
''' is set.
''' </summary>
Public Class getFacilityVenueResultDTO
    Property CPROPERTY_ID As String
    Property CFACILITY_CODE As String
    Property CVENUE_CODE As String
    Property CVENUE_NAME As String
    Property IMAX_PERSON As Integer
    Property LACTIVE As Boolean
    Property CUPDATE_BY As String
    Property DUPDATE_DATE As DateTime
    Property CCREATE_BY As String
    Property DCREATE_DATE As DateTime
    Property LSEQ_BOOKING_TIME As Boolean
End Class
