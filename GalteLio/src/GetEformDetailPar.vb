' Plain holder of four string auto-properties, the same four key fields that open the
' working-status parameter class.
Imports Newtonsoft.Json.Converters
Imports R_Common
Imports R_Core
Imports Newtonsoft.Json
Public Class GetEformDetailPar

    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
End Class
