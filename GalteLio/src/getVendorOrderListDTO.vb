''' <summary>
''' Vendor order filter input; the period bounds are Strings, so dates go unvalidated here.
''' </summary>
Public Class getVendorOrderListDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CTRANSACTION_STATUS As String
    Public Property CPERIOD_FROM As String
    Public Property CPERIOD_TO As String
End Class
