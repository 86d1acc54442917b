' Stand-in for the maker's framework, namespace R_Front_WebAPI (the real assembly is not available).
' R_APIUtility.R_APIRequestObject sends one HTTP request with System.Net.Http.HttpClient to the base
' URL (last argument) joined with the route (first argument), with the given headers and, for a body, Content-Type
' application/json; it reads the JSON answer into T with Newtonsoft. A non-success status raises an
' R_Exception whose ErrNo is the status code and whose description is the answer body.
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

Namespace R_Front_WebAPI

    Public Enum E_APIMethod
        [Get]
        Post
        Put
        Delete
    End Enum

    Public Class R_APIUtility
        Private Shared ReadOnly _oClient As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(100)}

        ''' <summary>
        ''' pcUrl is the route (or an absolute URL), pcBaseDomain the base URL it is joined to. plFlag has
        ''' no known meaning in the callers (always False) and is not used.
        ''' </summary>
        Public Shared Function R_APIRequestObject(Of T)(pcUrl As String, peMethod As E_APIMethod, poHeaders As List(Of R_Common.R_NameValue),
                                                        pcBody As String, plFlag As Boolean, pcBaseDomain As String) As T
            Dim lcUrl As String = _Combine(pcBaseDomain, pcUrl)
            Dim loRequest As HttpRequestMessage
            Dim loResponse As HttpResponseMessage
            Dim lcAnswer As String
            Dim lcContentType As String = "application/json"
            Dim loEx As R_Common.R_Exception

            loRequest = New HttpRequestMessage(_Method(peMethod), lcUrl)
            If poHeaders IsNot Nothing Then
                For Each loHeader In poHeaders
                    If loHeader Is Nothing OrElse String.IsNullOrWhiteSpace(loHeader.Name) Then Continue For
                    If loHeader.Name.Trim().Equals("Content-Type", StringComparison.OrdinalIgnoreCase) Then
                        lcContentType = loHeader.Value
                    Else
                        loRequest.Headers.TryAddWithoutValidation(loHeader.Name.Trim(), loHeader.Value)
                    End If
                Next
            End If
            If pcBody IsNot Nothing AndAlso peMethod <> E_APIMethod.Get Then
                loRequest.Content = New StringContent(pcBody, Encoding.UTF8)
                loRequest.Content.Headers.Remove("Content-Type")
                loRequest.Content.Headers.TryAddWithoutValidation("Content-Type", lcContentType)
            End If

            ' Off the caller's synchronization context, so waiting here cannot deadlock ASP.NET.
            loResponse = Task.Run(Function() _oClient.SendAsync(loRequest)).GetAwaiter().GetResult()
            lcAnswer = Task.Run(Function() loResponse.Content.ReadAsStringAsync()).GetAwaiter().GetResult()

            If Not loResponse.IsSuccessStatusCode Then
                loEx = New R_Common.R_Exception()
                loEx.Add(CInt(loResponse.StatusCode).ToString(), lcAnswer)
                Throw loEx
            End If
            If GetType(T) Is GetType(String) Then Return CType(CObj(lcAnswer), T)
            If String.IsNullOrWhiteSpace(lcAnswer) Then Return Nothing
            Return JsonConvert.DeserializeObject(Of T)(lcAnswer)
        End Function

        Private Shared Function _Combine(pcBase As String, pcRoute As String) As String
            Dim lcRoute As String = If(pcRoute, "").Trim()
            Dim lcBase As String = If(pcBase, "").Trim()

            If lcRoute.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse lcRoute.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return lcRoute
            If lcBase = "" Then Return lcRoute
            If lcRoute = "" Then Return lcBase
            Return lcBase.TrimEnd("/"c) & "/" & lcRoute.TrimStart("/"c)
        End Function

        Private Shared Function _Method(peMethod As E_APIMethod) As HttpMethod
            Select Case peMethod
                Case E_APIMethod.Post : Return HttpMethod.Post
                Case E_APIMethod.Put : Return HttpMethod.Put
                Case E_APIMethod.Delete : Return HttpMethod.Delete
                Case Else : Return HttpMethod.Get
            End Select
        End Function
    End Class

End Namespace
