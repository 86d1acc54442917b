' Carries property, position, category and building values plus a package date range, all as plain
' strings.
Imports R_Common
Imports R_Storage

Public Class getPriorityPackageOutListDTO
    Public Property CPROPERTY_ID As String
    Public Property CPOSITION_NAME As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
End Class
