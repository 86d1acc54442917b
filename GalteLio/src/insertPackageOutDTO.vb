''' <summary>
''' Matches the package-in insert shape, but names a sender instead of a receiver and has no
''' position field.
''' </summary>
Public Class insertPackageOutDTO
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CUNIT_ID As String
    Public Property CBUILDING_NAME As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CSENDER_NAME As String
    Public Property CNOTE As String
    Public Property CCREATE_BY As String
    Public Property OPHOTO As Byte()
End Class
