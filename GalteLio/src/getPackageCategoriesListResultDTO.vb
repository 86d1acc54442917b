''' <summary>
''' Pairs a code with a name, both strings, for one package category.
''' </summary>
Public Class getPackageCategoriesListResultDTO
    Public Property CCODE As String
    Public Property CNAME As String

End Class
