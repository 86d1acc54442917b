''' <summary>
''' Groups five String properties with no logic or validation; any left unset remain Nothing.
''' </summary>
Public Class getTenantPackageListDTO
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CUNIT_ID As String
    Public Property CPOSITION_NAME As String
    Public Property CPACKAGE_TYPE As String
End Class
