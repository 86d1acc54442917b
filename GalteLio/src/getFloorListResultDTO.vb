''' <summary>
''' Pairs a floor ID with a floor name, both stored as strings.
''' </summary>
Public Class getFloorListResultDTO
    Public Property CFLOOR_ID As String
    Public Property CFLOOR_NAME As String
End Class
