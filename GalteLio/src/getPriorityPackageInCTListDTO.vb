' Two input parameter sets with the same fields, except that the _V2 class adds
' CPACKAGE_ORDER_TYPE. The date bounds are plain strings, so nothing here checks their format or
' order.
Imports System.ComponentModel.DataAnnotations
Public Class getPriorityPackageInCTListDTO_V2
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_CATEGORY As String

    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
    Public Property CPACKAGE_ORDER_TYPE As String
End Class

Public Class getPriorityPackageInCTListDTO
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_CATEGORY As String

    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
End Class
