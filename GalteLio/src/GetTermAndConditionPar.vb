''' <summary>
''' Key of a term-and-condition lookup: a property and a transaction code.
''' </summary>
Public Class GetTermAndConditionPar
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
End Class
