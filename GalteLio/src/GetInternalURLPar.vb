' Carries a single property identifier string and nothing else.
Imports R_Common

Public Class GetInternalURLPar
    Public Property CPROPERTY_ID As String
End Class
