Imports R_Common

''' <summary>
''' The gateway client's HTTP helper: pcBaseUrl followed by pcPath (the path is also the signed
''' Request-Target), sent through the framework's R_APIUtility. A non-success answer raises an
''' R_Exception whose description is the gateway's JSON error, which JokulCLS reads back as
''' JokulStatusError.
''' </summary>
Public Class CommonUtility

    Public Enum E_APIMethod
        [Get]
        Post
    End Enum

    Public Shared Function R_APIRequestObject(Of T)(pcBaseUrl As String, pcPath As String, peMethod As E_APIMethod, poHeaders As List(Of R_NameValue), pcBody As String, plFlag As Boolean, poExtra As Object) As T
        Return R_Front_WebAPI.R_APIUtility.R_APIRequestObject(Of T)(pcPath, If(peMethod = E_APIMethod.Post, R_Front_WebAPI.E_APIMethod.Post, R_Front_WebAPI.E_APIMethod.Get),
                                                                  poHeaders, pcBody, plFlag, pcBaseUrl)
    End Function

End Class
