''' <summary>
''' Plain data carriers with public auto-properties and no behavior, so each property reads back
''' whatever was last assigned and defaults to Nothing, zero or False. insertOrderDTO nests a list
''' of oProductListData items, one entry per ordered product with its own quantity, price and
''' discount. Request shapes carry the identifiers a lookup needs, while the result shapes add
''' names, status, role and audit fields.
''' </summary>
Public Class getVendorOrderListResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CTENANT_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CTRANSACTION_STATUS_ID As String
    Public Property CTRANSACTION_STATUS_NAME As String
    ''' <summary>
    ''' A non-nullable Date never holds Nothing; if unset it keeps the default Date value, unlike
    ''' the Date? fields below, which stay Nothing until assigned.
    ''' </summary>
    Public Property DCREATE_DATE As Date
    Public Property CTENANT_NAME As String
    Public Property CUNIT_ID As String
    Public Property CVENDOR_NAME As String
    Public Property DTENANT_EXPECTED_DELIVERY_FROM As Date?
    Public Property DTENANT_EXPECTED_DELIVERY_TO As Date?
    Public Property DVENDOR_EXPECTED_DELIVERY_FROM As Date?
    Public Property DVENDOR_EXPECTED_DELIVERY_TO As Date?
    Public Property DVENDOR_ACCEPTED_DATE As Date?
    Public Property DVENDOR_DELIVERED_DATE As Date?
End Class

Public Class insertProductDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CPRODUCT_NAME As String
    Public Property IPRODUCT_QUANTITY As Integer
    Public Property CPRODUCT_MEASUREMENT As String
    Public Property NPRODUCT_PRICE As Decimal
    Public Property NPRODUCT_DISCOUNT As Decimal
    Public Property LACTIVE As Boolean
    Public Property CSTORAGE_ID As String
    ''' <summary>
    ''' Byte array with no size limit here; it stays Nothing when no photo is assigned.
    ''' </summary>
    Public Property OPHOTO As Byte()
    Public Property CCREATE_BY As String
    Public Property CUPDATE_BY As String
End Class

Public Class insertOrderDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CTENANT_ID As String
    Public Property CTENANT_NAME As String
    Public Property CBUILDING_ID As String
    Public Property CBUILDING_NAME As String
    ''' <summary>
    ''' Typed String rather than Date?, so nothing in this class checks that the text is a valid
    ''' date.
    ''' </summary>
    Public Property CTENANT_EXPECTED_DELIVERY_FROM As String
    Public Property CCREATE_BY As String
    ''' <summary>
    ''' Not initialized, so the list is Nothing until a caller assigns one; adding items before that
    ''' would throw a NullReferenceException.
    ''' </summary>
    Public Property OPRODUCT_LIST As List(Of oProductListData)
    Public Property CPAYMENT_METHOD As String
    Public Property CUNIT_ID As String
End Class

Public Class oProductListData
    Public Property CPRODUCT_ID As String
    Public Property IORDERING_PRODUCT_QUANTITY As Integer
    Public Property NORDERING_PRODUCT_PRICE As Decimal
    Public Property NORDERING_PRODUCT_DISCOUNT As Decimal
End Class

Public Class getVendorUserDetailDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CUSER_ID As String
End Class

Public Class getVendorUserDetailResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CUSER_ID As String
    Public Property CUSER_NAME As String
    Public Property CUSER_EMAIL As String
    ''' <summary>
    ''' Held as a byte array, while the login request below takes the password as a String; no
    ''' conversion between the two happens in these classes.
    ''' </summary>
    Public Property OUSER_PASSWORD As Byte()
    Public Property LACTIVE As Boolean
    Public Property CCREATE_BY As String
    Public Property DCREATE_DATE As Date
    Public Property CUPDATE_BY As String
    Public Property DUPDATE_DATE As Date
    Public Property CROLE_TYPE As String
End Class

Public Class getVendorUserListDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
End Class

Public Class getVendorUserListResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CUSER_ID As String
    Public Property CUSER_NAME As String
    Public Property LACTIVE As Boolean
    Public Property CROLE_TYPE As String
End Class

Public Class OsUserLoginDTO
    Public Property CPROPERTY_ID As String
    Public Property CUSER_ID As String
    Public Property CPASSWORD As String
End Class
