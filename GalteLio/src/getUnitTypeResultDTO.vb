''' <summary>
''' Empty class without properties or methods, so its instances hold nothing.
''' </summary>
Public Class getUnitTypeResultDTO

End Class
