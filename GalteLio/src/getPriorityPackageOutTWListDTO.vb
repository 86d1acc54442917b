''' <summary>
''' Holds request parameters as plain Strings: property, building, package category and an unparsed
''' from/to date range.
''' </summary>
Public Class getPriorityPackageOutTWListDTO
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
End Class
