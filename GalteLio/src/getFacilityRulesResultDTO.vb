''' <summary>
''' Holds a facility rules record with a code, a description and audit fields. Both DateTime
''' properties stay at DateTime.MinValue until they are set.
''' </summary>
Public Class getFacilityRulesResultDTO
    Property CPROPERTY_ID As String
    Property CFACILITY_CODE As String
    Property CFACILITY_NAME As String
    Property CRULES_CODE As String
    Property CRULES_DESCRIPTION As String
    Property CUPDATE_BY As String
    Property DUPDATE_DATE As DateTime
    Property CCREATE_BY As String
    Property DCREATE_DATE As DateTime
End Class
