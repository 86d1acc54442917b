''' <summary>
''' Two parameter holders carry list filters: property, building, package category and a date range.
''' The range bounds are Strings that are not checked here.
''' </summary>
Public Class getPriorityPackageOutEXListDTO_V2
#Region "Property"

    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
    ''' <summary>
    ''' This member is present only in V2 and stays Nothing unless assigned.
    ''' </summary>
    Public Property CPACKAGE_ORDER_TYPE As String
#End Region
End Class
Public Class getPriorityPackageOutEXListDTO
#Region "Property"

    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
#End Region
End Class
