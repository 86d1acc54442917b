''' <summary>
''' Empty class with no members, so its instances hold no values.
''' </summary>
Public Class getInternalURLResultDTO

End Class
