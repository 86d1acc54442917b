Imports System.Net.Http
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' Host glue: FastCGI passes request headers as HTTP_* variables, and fastcgi-mono-server4 turns
''' their underscores into dashes (CLIENT_ID arrives as Client-Id). This gives every dashed header
''' its underscore name back as well, so the filters find CLIENT_ID and CCUSTOMER_ID.
''' </summary>
Public Class FastCgiHeaderHandler
    Inherits DelegatingHandler

    Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
        For Each loHeader In request.Headers.Where(Function(h) h.Key.Contains("-")).ToList()
            Dim lcName = loHeader.Key.Replace("-", "_")
            If Not request.Headers.Contains(lcName) Then
                request.Headers.TryAddWithoutValidation(lcName, loHeader.Value)
            End If
        Next
        Return MyBase.SendAsync(request, cancellationToken)
    End Function
End Class
