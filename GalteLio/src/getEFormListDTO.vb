''' <summary>
''' Holds four string and two integer public properties with no logic; unset ones stay Nothing or 0.
''' </summary>
Public Class getEFormListDTO
    Public Property CPROPERTY_ID As String
    Public Property CTENANT_ID As String
    Public Property CWORKING_STATUS As String
    Public Property CPROGRAM_ID As String
    Public Property IPAGE_NO As Integer
    Public Property IROW_PER_PAGE As Integer
End Class
