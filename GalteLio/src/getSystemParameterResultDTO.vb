''' <summary>
''' Pairs the String CTIME_ZONE with the Boolean LCENTRAL, which defaults to False.
''' </summary>
Public Class getSystemParameterResultDTO
    Public Property CTIME_ZONE As String
    Public Property LCENTRAL As Boolean
End Class
