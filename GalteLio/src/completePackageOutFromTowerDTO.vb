''' <summary>
''' Carries property, reference number, building, unit and position identifiers, plus a note, the
''' updater and photo bytes.
''' </summary>
Public Class completePackageOutFromTowerDTO
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_ID As String
    Public Property CUNIT_ID As String
    Public Property CPOSITION_NAME As String
    Public Property CNOTE As String
    Public Property CUPDATE_BY As String
    Public Property OPHOTO As Byte()
End Class
