''' <summary>
''' Data shapes for an error reply: JokulStatusError wraps an error object, and a detail type lists
''' constraint violations, each with path, message and invalid value.
''' </summary>
Public Class detail_JokulStatusError
    Public Property errorType As String
    Public Property constraintViolations As List(Of constraintViolations_JokulStatusError)

End Class
Public Class constraintViolations_JokulStatusError
    Public Property path As String
    Public Property message As String
    Public Property invalidValue As String

End Class
Public Class JokulStatusError
    Public Property [error] As error_JokulStatusError

End Class
