''' <summary>
''' Holds four string values: property, facility, language and rules codes.
''' </summary>
Public Class getFacilityRulesDTO
    Property CPROPERTY_ID As String
    Property CFACILITY_CODE As String
    Property CLANGUAGE_ID As String
    Property CRULES_CODE As String
End Class
