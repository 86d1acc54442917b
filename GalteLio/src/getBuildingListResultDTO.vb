''' <summary>
''' Pairs a building ID with a building name, both stored as strings.
''' </summary>
Public Class getBuildingListResultDTO
    Public Property CBUILDING_ID As String
    Public Property CBUILDING_NAME As String
End Class
