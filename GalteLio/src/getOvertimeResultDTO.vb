''' <summary>
''' Defines no properties or methods, so an instance carries no data.
''' </summary>
Public Class getOvertimeResultDTO

End Class
