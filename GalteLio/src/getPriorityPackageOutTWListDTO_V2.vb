''' <summary>
''' Holds the same five String parameters as getPriorityPackageOutTWListDTO plus
''' CPACKAGE_ORDER_TYPE, with no logic or validation.
''' </summary>
Public Class getPriorityPackageOutTWListDTO_V2
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CPACKAGE_DATE_FROM As String
    Public Property CPACKAGE_DATE_TO As String
    Public Property CPACKAGE_ORDER_TYPE As String
End Class
