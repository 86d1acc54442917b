' Plain holder of four string filters and two integer paging fields, none validated.
Imports Newtonsoft.Json.Converters
Imports R_Common
Imports R_Core
Imports Newtonsoft.Json
Public Class GetEformListPar

    Public Property CPROPERTY_ID As String
    Public Property CTENANT_ID As String
    Public Property CWORKING_STATUS As String
    Public Property CPROGRAM_ID As String
    ''' <summary>
    ''' Unset integers default to zero, whereas unset strings stay Nothing.
    ''' </summary>
    Public Property IPAGE_NO As Integer
    Public Property IROW_PER_PAGE As Integer
End Class
