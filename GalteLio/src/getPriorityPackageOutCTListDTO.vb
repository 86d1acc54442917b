''' <summary>
''' Groups input values for property, building, package category and a from-to date range, all kept
''' as unparsed strings.
''' </summary>
Public Class getPriorityPackageOutCTListDTO

    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String

End Class
