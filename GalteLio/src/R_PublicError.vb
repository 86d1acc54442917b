''' <summary>
''' Holds an error as two strings, a code and a message.
''' </summary>
Public Class R_PublicError
    Public Property code As String
    Public Property message As String
End Class
