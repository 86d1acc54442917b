''' <summary>
''' Holds a single vendor ID string as its only input field.
''' </summary>
Public Class OsValidateVendorAvailabilityDTO
    Public Property CVENDOR_ID As String
End Class
