''' <summary>
''' Holds string fields locating a package, with a note and the updating user, plus a photo kept as
''' raw bytes.
''' </summary>
Public Class completeFromCentralPackageInDTO
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_ID As String
    Public Property CUNIT_ID As String
    Public Property CPOSITION_NAME As String
    Public Property CNOTE As String
    Public Property CUPDATE_BY As String
    Public Property OPHOTO As Byte()
End Class
