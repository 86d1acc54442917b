''' <summary>
''' Plain data holder with six string properties: property, reference number, building, unit,
''' position name and updating user.
''' </summary>
Public Class cancelPackageInDTO
    Public Property CPROPERTY_ID As String
    Public Property CREFERENCE_NO As String
    Public Property CBUILDING_ID As String
    Public Property CUNIT_ID As String
    Public Property CPOSITION_NAME As String
    Public Property CUPDATE_BY As String


End Class
