''' <summary>
''' Holds property, tenant and language identifiers as three strings.
''' </summary>
Public Class getUnitTenantDTO
    Property CPROPERTY_ID As String
    Property CTENANT_ID As String
    Property CLANGUAGE_ID As String
End Class
