Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports R_Common

''' <summary>
''' The gateway client's HTTP helper: one request with JSON in and out.
''' </summary>
Public Class CommonUtility

    Public Enum E_APIMethod
        [Get]
        Post
    End Enum

    ''' <summary>
    ''' Sends pcBaseUrl followed by pcPath, joined as given because the path is also the signed
    ''' Request-Target. Every entry of poHeaders becomes a request header, and a Post carries
    ''' pcBody as application/json. A 2xx answer is read into T (an empty answer gives Nothing).
    ''' Any other answer raises an error whose description is the gateway's JSON error, for example
    ''' {"error":{"code":"data_not_found","message":"..."}}, which JokulCLS and its callers read
    ''' back as JokulStatusError. An answer that is not a JSON object is put into that shape with
    ''' the code http_&lt;status&gt;. When no answer comes at all, the code is request_failed.
    ''' When plHideLog is True, the body and the answer stay out of the debug log. poTimeout is
    ''' how long to wait for the answer, as a TimeSpan or as seconds. Nothing keeps HttpClient's
    ''' default.
    ''' </summary>
    Public Shared Function R_APIRequestObject(Of T)(pcBaseUrl As String, pcPath As String, peMethod As E_APIMethod, poHeaders As List(Of R_NameValue), pcBody As String, plHideLog As Boolean, poTimeout As Object) As T
        Dim loEx As New R_Exception
        Dim loResult As T
        Dim lcUrl As String = If(pcBaseUrl, "") & If(pcPath, "")
        Dim lcAnswer As String = ""
        Dim lcError As String = Nothing

        Try
            Logger.Log.Info("API request " & peMethod.ToString().ToUpper() & " " & lcUrl)
            If Not plHideLog AndAlso peMethod = E_APIMethod.Post Then
                Logger.Log.Debug(pcBody)
            End If

            Using loClient As New HttpClient()
                If poTimeout IsNot Nothing Then
                    If TypeOf poTimeout Is TimeSpan Then
                        loClient.Timeout = DirectCast(poTimeout, TimeSpan)
                    Else
                        loClient.Timeout = TimeSpan.FromSeconds(Convert.ToDouble(poTimeout))
                    End If
                End If

                Using loRequest As New HttpRequestMessage(If(peMethod = E_APIMethod.Post, HttpMethod.Post, HttpMethod.Get), lcUrl)
                    If poHeaders IsNot Nothing Then
                        For Each loHeader As R_NameValue In poHeaders
                            loRequest.Headers.TryAddWithoutValidation(loHeader.Name, loHeader.Value)
                        Next
                    End If
                    If peMethod = E_APIMethod.Post Then
                        loRequest.Content = New StringContent(If(pcBody, ""), Encoding.UTF8, "application/json")
                    End If

                    Dim loResponse As HttpResponseMessage
                    Try
                        loResponse = loClient.SendAsync(loRequest).GetAwaiter().GetResult()
                    Catch ex As Exception
                        ' No answer (refused, timed out, bad URL): the same error shape, so the
                        ' callers' reading of the description still works.
                        Throw New Exception(ErrorJson("request_failed", ex.GetBaseException().Message), ex)
                    End Try

                    Using loResponse
                        If loResponse.Content IsNot Nothing Then
                            lcAnswer = loResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                        End If
                        Logger.Log.Info("API answer " & CInt(loResponse.StatusCode).ToString() & " " & lcUrl)
                        If Not plHideLog Then
                            Logger.Log.Debug(lcAnswer)
                        End If

                        If loResponse.IsSuccessStatusCode Then
                            If Not String.IsNullOrWhiteSpace(lcAnswer) Then
                                loResult = JsonConvert.DeserializeObject(Of T)(lcAnswer)
                            End If
                        ElseIf IsJsonObject(lcAnswer) Then
                            lcError = lcAnswer
                        Else
                            lcError = ErrorJson("http_" & CInt(loResponse.StatusCode).ToString(),
                                                If(String.IsNullOrWhiteSpace(lcAnswer), loResponse.ReasonPhrase, lcAnswer))
                        End If
                    End Using
                End Using
            End Using

            If lcError IsNot Nothing Then
                Throw New Exception(lcError)
            End If
        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(ex.Message)
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    Private Shared Function IsJsonObject(pcText As String) As Boolean
        If String.IsNullOrWhiteSpace(pcText) OrElse Not pcText.TrimStart().StartsWith("{") Then
            Return False
        End If
        Try
            Return TypeOf JToken.Parse(pcText) Is JObject
        Catch ex As JsonException
            Return False
        End Try
    End Function

    Private Shared Function ErrorJson(pcCode As String, pcMessage As String) As String
        Dim loError As New JObject From {{"code", pcCode}, {"message", If(pcMessage, "")}}
        Return New JObject From {{"error", loError}}.ToString(Formatting.None)
    End Function

End Class
