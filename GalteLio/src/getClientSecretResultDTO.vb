' Pairs a property ID with a client ID and secret key, all strings.
Option Strict On
Public Class getClientSecretResultDTO
    Public Property CPROPERTY_ID As String
    Public Property CCLIENT_ID As String
    Public Property CSECRET_KEY As String
End Class
