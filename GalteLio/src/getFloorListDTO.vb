''' <summary>
''' Holds a property ID and a building ID, both strings, with no other fields.
''' </summary>
Public Class getFloorListDTO
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
End Class
