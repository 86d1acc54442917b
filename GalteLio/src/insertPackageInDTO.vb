''' <summary>
''' Bundles the fields for inserting a package-in: property, building, unit, position, building
''' name, category, receiver, note, creator and photo bytes; it has no reference number field.
''' </summary>
Public Class insertPackageInDTO
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CUNIT_ID As String
    Public Property CPOSITION_NAME As String
    Public Property CBUILDING_NAME As String
    Public Property CPACKAGE_CATEGORY As String
    Public Property CRECEIVER_NAME As String
    Public Property CNOTE As String
    Public Property CCREATE_BY As String
    Public Property OPHOTO As Byte()
End Class
