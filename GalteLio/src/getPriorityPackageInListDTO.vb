''' <summary>
''' Holds six string values (property, position, category, building, and a from and to package
''' date), none of them parsed or checked.
''' </summary>
Public Class getPriorityPackageInListDTO
    Public Property CPROPERTY_ID As String
    Public Property CPOSITION_NAME As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
End Class
