''' <summary>
''' Holds one Boolean availability flag, which is False until it is set.
''' </summary>
Public Class OsValidateVendorAvailabilityResultDTO
    Public Property LAVAILABLE As Boolean
End Class
