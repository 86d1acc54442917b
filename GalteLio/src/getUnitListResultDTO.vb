''' <summary>
''' Wraps only one String, CUNIT_ID, with no other members or logic.
''' </summary>
Public Class getUnitListResultDTO
    Public Property CUNIT_ID As String
End Class
