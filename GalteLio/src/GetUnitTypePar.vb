' Carries property, tenant and language identifiers as plain strings, with no behaviour.
Imports R_Common

Public Class GetUnitTypePar
    Public Property CPROPERTY_ID As String
    Public Property CTENANT_ID As String
    Public Property CLANGUAGE_ID As String
End Class
