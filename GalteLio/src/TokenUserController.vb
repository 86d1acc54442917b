Imports R_Common
Imports System.Web.Http
Imports R_Front_WebAPI
Imports System.Net.Http
Imports System.Configuration
Imports System.Net.Http.Formatting

<RoutePrefix("api/TokenUser")>
Public Class TokenUserController
    Inherits ApiController

    <OverrideAuthorization>
    <Route("getTokenUser")>
    <HttpPost>
    Public Function getTokenUser(<FromBody> poParam As getClientSecretDTO) As getTokenUserResultDTO
        Dim lcrtn As String = ""
        Dim loEx As New R_Exception
        Dim loResult As New getTokenUserResultDTO
        Dim loHeader As New List(Of R_NameValue)
        Dim loParamHead As getClientSecretResultDTO = New getClientSecretResultDTO
        Dim lcBaseDomain As String = ""

        Try
            System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(senderX, certificate, chain, sslPolicyErrors) sslPolicyErrors = System.Net.Security.SslPolicyErrors.None)

            Dim loCommon As New CommonCLS
            loParamHead = loCommon.getClientSecret(poParam)

            If loParamHead IsNot Nothing Then
                'Param Header
                loHeader.Add(New R_NameValue With {.Name = "x-company-id", .Value = loParamHead.CPROPERTY_ID})
                loHeader.Add(New R_NameValue With {.Name = "x-client-id", .Value = loParamHead.CCLIENT_ID})

                ' timestamp
                Dim time As String = DateTime.UtcNow.ToString("s")

                Dim sig As String = Create_HMACSHA256_Sign(loParamHead.CSECRET_KEY, loParamHead.CCLIENT_ID + "|" + time)
                loHeader.Add(New R_NameValue With {.Name = "x-timestamp", .Value = time})
                loHeader.Add(New R_NameValue With {.Name = "x-signature", .Value = sig})

                'Param Body
                Dim lcRequestUri As String = ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString()
                lcBaseDomain = ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()
                loResult = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(lcRequestUri, E_APIMethod.Post, loHeader, "", False, lcBaseDomain)
            End If

        Catch ex As Exception
            loEx.Add(ex)
        End Try
        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    Public Function Create_HMACSHA256_Sign(ByVal SecretKey As String, ByVal Message As String) As String
        Dim encoding As System.Text.Encoding = New System.Text.ASCIIEncoding
        Dim keyByte() As Byte = encoding.GetBytes(SecretKey)
        Dim messageBytes() As Byte = encoding.GetBytes(Message)
        Using hmacsha256 As System.Security.Cryptography.HMACSHA256 = New System.Security.Cryptography.HMACSHA256(keyByte)
            Dim hashmessage() As Byte = hmacsha256.ComputeHash(messageBytes)
            Create_HMACSHA256_Sign = BitConverter.ToString(hashmessage).Replace("-", "").ToLower

        End Using

    End Function
End Class
