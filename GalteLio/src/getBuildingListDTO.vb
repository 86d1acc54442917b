''' <summary>
''' Holds only a property ID string, the single field of this input.
''' </summary>
Public Class getBuildingListDTO
    Public Property CPROPERTY_ID As String
End Class
