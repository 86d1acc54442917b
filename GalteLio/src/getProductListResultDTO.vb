''' <summary>
''' Holds one product record as fourteen independent auto-properties. NPRODUCT_SHARING_PERCENTAGE
''' and NPRODUCT_SHARING_VALUE are stored separately, so nothing here keeps them consistent with
''' each other or with the price. LACTIVE defaults to False and the numeric fields default to zero.
''' </summary>
Public Class getProductListResultDTO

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
    Public Property NPRODUCT_SHARING_PERCENTAGE As Decimal
    Public Property NPRODUCT_SHARING_VALUE As Decimal
    Public Property CSTORAGE_ID As String

End Class
