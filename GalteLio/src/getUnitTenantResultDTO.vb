''' <summary>
''' Holds one tenant unit row with building, floor and unit identifiers and names, unit type,
''' agreement number, strata and lease status, and tenant name. CSEQ_NO is the only Integer, and
''' every other property is a string.
''' </summary>
Public Class getUnitTenantResultDTO
    Property CPROPERTY_ID As String
    Property CTENANT_ID As String
    Property CSEQ_NO As Integer
    Property CBUILDING_ID As String
    Property CBUILDING_NAME As String
    Property CFLOOR_ID As String
    Property CFLOOR_NAME As String
    Property CUNIT_ID As String
    Property CUNIT_TYPE As String
    Property CUNIT_TYPE_NAME As String
    Property CAGGREEMENT_NO As String
    Property CSTRATA_STATUS As String
    Property CLEASE_STATUS As String
    Property CTENANT_NAME As String
End Class
