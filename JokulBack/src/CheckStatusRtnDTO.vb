''' <summary>
''' Answer of a status check: the gateway's status, or its error answer when it refused.
''' </summary>
Public Class CheckStatusRtnDTO
    Public Property NotifyBody As NotifyBodyDTO
    Public Property errorJokul As JokulStatusError
End Class
