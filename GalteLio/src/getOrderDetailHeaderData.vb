''' <summary>
''' Holds order header values as plain auto-properties with no logic or validation. Date and
''' DateTime are the same non-nullable type, so an unset date reads as Date.MinValue rather than
''' Nothing, while the strings and the OPHOTO byte array default to Nothing. Each name's first
''' letter matches its declared type.
''' </summary>
Public Class getOrderDetailHeaderData

    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CTENANT_ID As String
    Public Property CTENANT_NAME As String
    Public Property CTRANSACTION_STATUS_ID As String
    Public Property CTRANSACTION_STATUS_NAME As String
    Public Property DTENANT_EXPECTED_DELIVERY_FROM As Date
    Public Property DTENANT_EXPECTED_DELIVERY_TO As Date
    Public Property DVENDOR_ACCEPTED_DATE As Date
    Public Property DVENDOR_EXPECTED_DELIVERY_FROM As Date
    Public Property DVENDOR_EXPECTED_DELIVERY_TO As Date
    Public Property DVENDOR_DELIVERED_DATE As Date
    Public Property CVENDOR_DELIVERED_NOTE As String
    Public Property CPAYMENT_METHOD As String
    Public Property DCREATE_DATE As DateTime
    Public Property OPHOTO As Byte()
    Public Property CVENDOR_NAME As String
    Public Property CUNIT_ID As String
    Public Property CSTORAGE_ID As String
    Public Property DTENANT_CANCELLED_DATE As DateTime

End Class
