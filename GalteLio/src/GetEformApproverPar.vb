Imports R_Common

''' <summary>
''' Holds a property, transaction code, reference date and reference number, all strings, with no
''' logic.
''' </summary>
Public Class GetEformApproverPar
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
End Class
