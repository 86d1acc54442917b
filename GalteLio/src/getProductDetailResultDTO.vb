''' <summary>
''' Holds one product's detail record as plain auto-properties with no logic or validation, so
''' callers fill and read every field directly.
''' </summary>
Public Class getProductDetailResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CPRODUCT_ID As String
    Public Property CPRODUCT_NAME As String
    Public Property IPRODUCT_QUANTITY As Integer
    Public Property IPRODUCT_QUANTITY_ON_ORDER As Integer
    Public Property CPRODUCT_MEASUREMENT As String
    Public Property NPRODUCT_PRICE As Decimal
    Public Property NPRODUCT_DISCOUNT As Decimal
    Public Property LACTIVE As Boolean
    Public Property CSTORAGE_ID As String
    ''' <summary>
    ''' Only this detail shape carries photo bytes. Json.NET serializes them as base64 text.
    ''' </summary>
    Public Property OPHOTO As Byte()
    ''' <summary>
    ''' Percentage and value are stored independently; nothing here derives one from the other or
    ''' keeps them consistent.
    ''' </summary>
    Public Property NPRODUCT_SHARING_PERCENTAGE As Decimal
    Public Property NPRODUCT_SHARING_VALUE As Decimal

End Class
