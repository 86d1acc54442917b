''' <summary>
''' Holds three String properties with no logic; unset ones remain Nothing.
''' </summary>
Public Class getUnitListDTO
    Public Property CPROPERTY_ID As String
    Public Property CBUILDING_ID As String
    Public Property CFLOOR_ID As String
End Class
