' Carries a property identifier and a user identifier as strings, with no behaviour.
Imports R_Common

Public Class GetTotalOutstandingFormPar
    Public Property CPROPERTY_ID As String
    Public Property CUSER_ID As String
End Class
