''' <summary>
''' Holds one row of a tenant order list as plain properties with no behavior. Each field's leading
''' letter matches its declared type: C is String, D is Date, N is Decimal.
''' </summary>
Public Class getTenantOrderListResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CTENANT_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CTRANSACTION_STATUS_ID As String
    Public Property CTRANSACTION_STATUS_NAME As String
    Public Property DCREATE_DATE As Date
    Public Property CTENANT_NAME As String
    Public Property CUNIT_ID As String
    Public Property NORDERING_SUMMARY_NETT As Decimal
    Public Property CVENDOR_NAME As String
    ''' <summary>
    ''' Only these four delivery dates are Nullable, so they may be Nothing, while an unset
    ''' DCREATE_DATE reads Date.MinValue.
    ''' </summary>
    Public Property DTENANT_EXPECTED_DELIVERY_FROM As Nullable(Of Date)
    Public Property DTENANT_EXPECTED_DELIVERY_TO As Nullable(Of Date)
    Public Property DVENDOR_EXPECTED_DELIVERY_FROM As Nullable(Of Date)
    Public Property DVENDOR_EXPECTED_DELIVERY_TO As Nullable(Of Date)


End Class
