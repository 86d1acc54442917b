' Describes one tenant unit: property, tenant, building, floor, unit and unit type, with name
' strings for several of them, plus agreement and status fields.
Imports R_Common

Public Class RSP_BP_GET_TENANT_UNIT_DTO
    Public Property CPROPERTY_ID As String
    Public Property CTENANT_ID As String
    ''' <summary>
    ''' CSEQ_NO is declared Integer, unlike the other C-prefixed fields, so an unset value reads as
    ''' 0.
    ''' </summary>
    Public Property CSEQ_NO As Integer
    Public Property CBUILDING_ID As String
    Public Property CBUILDING_NAME As String
    Public Property CFLOOR_ID As String
    Public Property CFLOOR_NAME As String
    Public Property CUNIT_ID As String
    Public Property CUNIT_TYPE As String
    Public Property CUNIT_TYPE_NAME As String
    Public Property CAGGREEMENT_NO As String
    Public Property CSTRATA_STATUS As String
    Public Property CLEASE_STATUS As String
End Class
