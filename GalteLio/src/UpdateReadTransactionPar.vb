''' <summary>
''' Parameters to set the read flag LREAD of one transaction reference for CUSER_ID.
''' </summary>
Public Class UpdateReadTransactionPar
    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_NO As String
    Public Property LREAD As Boolean
    Public Property CUSER_ID As String
End Class
