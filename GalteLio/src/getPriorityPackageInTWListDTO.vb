''' <summary>
''' Same query shape as the TN request classes: property, building, category and from/to date
''' filters, all strings, with the _V2 form again adding CPACKAGE_ORDER_TYPE.
''' </summary>
Public Class getPriorityPackageInTWListDTO_V2
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
    Public Property CPACKAGE_ORDER_TYPE As String
End Class
Public Class getPriorityPackageInTWListDTO
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
End Class
