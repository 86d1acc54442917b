' Declares plain data-transfer classes for an ordering system, each holding only public
' auto-implemented properties with no behaviour. Regions group request and result shapes per
' operation: deleting a product, listing vendors, delivery times and products, fetching order
' detail, and delivering or cancelling an order. Most request classes identify their target
' through string keys such as property, vendor, tenant and reference number. Result classes can
' nest further types, as vendors do with schedules and order detail does with its parts.
Imports R_Common
Imports R_RSPCommonLib
Imports System.Web.Http


#Region "Delete Product"
Public Class deleteProductDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CPRODUCT_ID As String
    Public Property CUPDATE_BY As String
End Class
#End Region

#Region "Get Available Vendor"

Public Class getAvailableVendorListDTO
    Public Property CPROPERTY_ID As String
End Class

Public Class getAvailableVendorListResultDTO
    Public Property CVENDOR_ID As String
    Public Property CVENDOR_NAME As String
    Public Property LOPEN As Boolean
    ''' <summary>
    ''' Each vendor carries its own list of per-day schedule entries. Like every reference-type auto
    ''' property here, it stays Nothing until assigned.
    ''' </summary>
    Public Property OAVAILABLE_VENDOR_SCHEDULE As List(Of getAvailableVendorScheduleData)
End Class

Public Class getAvailableVendorScheduleData
    Public Property CDAY_NAME As String
    ''' <summary>
    ''' This day-level open flag is separate from the vendor-level LOPEN on the result class.
    ''' </summary>
    Public Property LOPEN As Boolean
    ''' <summary>
    ''' Opening and closing hours are plain strings, so no time format or ordering is enforced by
    ''' this type.
    ''' </summary>
    Public Property COPEN_HOUR As String
    Public Property CCLOSE_HOUR As String
End Class

#End Region

#Region "Get Expected Delivery Time List"

Public Class getExpectedDeliveryTimeListDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
End Class

Public Class getExpectedDeliveryTimeListResultDTO
    Public Property CTIME_EXPECTED_FROM As String
    Public Property CTIME_EXPECTED_TO As String
    ''' <summary>
    ''' The range bounds are strings, and this flag alone says whether the range may be chosen.
    ''' </summary>
    Public Property LSELECTABLE As Boolean
End Class

#End Region

#Region "Get Order Detail"

Public Class getOrderDetailDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CTENANT_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CUSER_TYPE As String
    Public Property CTRANSACTION_STATUS As String
End Class

''' <summary>
''' Bundles header, product list, summary and accessibility data into one response. Each part is
''' Nothing until filled.
''' </summary>
Public Class getOrderDetailResultDTO
    Public Property getOrderDetailHeader As getOrderDetailHeaderData
    Public Property getOrderDetailProductList As List(Of getOrderDetailProductListData)
    Public Property getOrderDetailSummary As getOrderDetailHeaderSummaryData
    Public Property getOrderDetailAccessible As getOrderDetailAccessibleData
End Class

#End Region

#Region "Get Available Product List"

Public Class getAvailableProductListDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
End Class

Public Class getAvailableProductListResultDTO
    Public Property CCOMPANY_ID As String
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CPRODUCT_ID As String
    Public Property CPRODUCT_NAME As String
    Public Property IPRODUCT_QUANTITY As Integer
    Public Property IPRODUCT_QUANTITY_ON_ORDER As Integer
    Public Property IPRODUCT_QUANTITY_AVAILABLE As Integer
    Public Property CPRODUCT_MEASUREMENT As String
    ''' <summary>
    ''' Price, discount and nett are independent Decimal properties, and nothing here computes one
    ''' from the others.
    ''' </summary>
    Public Property NPRODUCT_PRICE As Decimal
    Public Property NPRODUCT_DISCOUNT As Decimal
    Public Property NPRODUCT_NETT As Decimal
    Public Property CSTORAGE_ID As String
End Class

#End Region

#Region "Deliver Order"

Public Class deliverOrderDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CTENANT_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CSTORAGE_ID As String
    ''' <summary>
    ''' The delivery photo travels as a raw byte array and is Nothing when none is set.
    ''' </summary>
    Public Property OPHOTO As Byte()
    Public Property CVENDOR_DELIVERED_NOTE As String
    Public Property CUPDATE_BY As String
End Class

#End Region

#Region "Cancel Order"

''' <summary>
''' Carries the same keys as the delivery request but no storage, photo or note fields.
''' </summary>
Public Class cancelOrderDTO
    Public Property CPROPERTY_ID As String
    Public Property CVENDOR_ID As String
    Public Property CTENANT_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CUPDATE_BY As String
End Class
#End Region
