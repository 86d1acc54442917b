''' <summary>
''' Holds the same fields as the package-in insert plus a reference number, and names an updater
''' rather than a creator.
''' </summary>
Public Class modifyPackageInDTO
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_ID As String
    Public Property CUNIT_ID As String
    Public Property CPOSITION_NAME As String
    Public Property CBUILDING_NAME As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CRECEIVER_NAME As String
    Public Property CNOTE As String
    Public Property CUPDATE_BY As String
    Public Property OPHOTO As Byte()
End Class
