''' <summary>
''' Holds six string values sent together as one request, with no checks or behaviour of its own.
''' </summary>
Public Class acceptOrderDTO

    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CTENANT_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CVENDOR_EXPECTED_DELIVERY_FROM As String
    Public Property CUPDATE_BY As String

End Class
