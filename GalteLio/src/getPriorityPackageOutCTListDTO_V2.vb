''' <summary>
''' Holds the same string inputs as getPriorityPackageOutCTListDTO plus CPACKAGE_ORDER_TYPE, and
''' nothing here checks or parses any of them.
''' </summary>
Public Class getPriorityPackageOutCTListDTO_V2
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
    Public Property CPACKAGE_ORDER_TYPE As String
End Class
