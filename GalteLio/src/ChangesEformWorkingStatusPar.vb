' Plain holder of six string auto-properties with no validation or defaults, so each stays Nothing
' until a caller sets it.
Imports Newtonsoft.Json.Converters
Imports R_Common
Imports R_Core
Imports Newtonsoft.Json
Public Class ChangesEformWorkingStatusPar

    Public Property CPROPERTY_ID As String
    Public Property CTRANSACTION_CODE As String
    Public Property CREFERENCE_DATE As String
    Public Property CREFERENCE_NO As String
    Public Property CWORKING_STATUS As String
    Public Property CUSER_ID As String
End Class
