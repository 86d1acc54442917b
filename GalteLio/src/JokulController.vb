Imports R_Common
Imports System.Web.Http
Imports JokulBack
Imports R_Front_WebAPI
Imports System.Net.Http
Imports R_BusinessObject
Imports System.IO
Imports R_StorageCommon
Imports R_Backend
Imports R_DBCommon
Imports System.Data.SqlClient
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Mvc
Imports System.Collections.Specialized
Imports EmailPaymentBack

Public Class JokulController
    Inherits Controller
    ' POST api/<controller>
    <System.Web.Mvc.HttpPost>
    Function notify(<FromBody()> poParam As JokulBack.NotifyBodyDTO) As Object
        Dim loJokul As New JokulCLS
        Dim loEx As New R_Exception
        Dim loNotifHead As New NotifyHeaderDTO
        Dim loCredential As New DOKU_CREDENTIAL_DTO
        Dim loEmail As New paymentEmailCLS
        Dim loParamEmail As New paymentEmailDTO
        Dim lcAmount As String = "0"
        Dim lcReqId As String = ""
        Dim GET_PAYMENT_REQUEST_JOKUL_ResultDTO As New GET_PAYMENT_REQUEST_JOKUL_ResultDTO
        Dim loBookingInfoResult As New DetailResultDTO
        Dim loBookingInfoParam As New DetailDTO
        Dim loStream As Stream = Request.InputStream
        loStream.Seek(0, System.IO.SeekOrigin.Begin)
        Dim lcBody As String = (New System.IO.StreamReader(loStream)).ReadToEnd()
        Try
            Dim lcUrl = Request.Url.AbsolutePath
            loNotifHead = getheader(Request.Headers)
            loNotifHead.NotifyPath = lcUrl
            If poParam.order IsNot Nothing AndAlso poParam.order.amount > 0 Then
                lcAmount = poParam.order.amount.ToString()
            End If
            If poParam.transaction IsNot Nothing AndAlso poParam.transaction.original_request_id IsNot Nothing Then
                lcReqId = poParam.transaction.original_request_id
            End If

            loBookingInfoParam.CREQUEST_ID = lcReqId
            loBookingInfoResult = loEmail.getBookingInfoJokul(loBookingInfoParam)
            loCredential = getCredential(loBookingInfoResult.CPROPERTY_ID)

            loJokul.JokulNotify(loBookingInfoResult.CTENANT_ID, poParam, loNotifHead, lcBody, loCredential)
            If poParam.transaction IsNot Nothing AndAlso poParam.transaction.status IsNot Nothing Then
                If poParam.transaction.status = "SUCCESS" Then
                    loParamEmail.CURL_JOKUL = ""
                    loParamEmail.CCOMPANY_ID = loBookingInfoResult.CPROPERTY_ID
                    loParamEmail.CDRIVING_RANGE_CODE = ""
                    loParamEmail.CAGENT_CODE = ""
                    loParamEmail.CLANGUAGE_ID = loCredential.CLANGUAGE_ID
                    loParamEmail.CONLINE_BOOKING_CODE = ""
                    loParamEmail.CMEMBER_ID = ""
                    loParamEmail.CAMOUNT = lcAmount
                    loParamEmail.CGUID = lcReqId
                    Dim loRequest As GET_PAYMENT_REQUEST_JOKUL_ResultDTO = loJokul.GetPaymentRequestJokul(lcReqId)
                    If loRequest.CREQUEST_TYPE = "BOOKING_FACILITY" Then
                        loEmail.paymentEmailSuccess(loParamEmail)
                    End If
                End If
            End If
        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(loEx)
        End Try
        loEx.ThrowExceptionIfErrors()
    End Function

    Private Function getheader(coll As NameValueCollection) As NotifyHeaderDTO
        Dim loResult As New NotifyHeaderDTO
        Dim arr1 As String() = coll.AllKeys

        For i = 0 To arr1.GetUpperBound(0)
            If arr1(i) = "Content-Type" Then
                Dim arr2 As String() = coll.GetValues(i)
                For j = 0 To arr2.GetUpperBound(0)
                    loResult.Content_Type = Server.HtmlEncode(arr2(j))
                Next
            End If
            If arr1(i) = "Signature" Then
                Dim arr2 As String() = coll.GetValues(i)
                For j = 0 To arr2.GetUpperBound(0)
                    loResult.Signature = Server.HtmlEncode(arr2(j))
                Next
            End If
            If arr1(i) = "Request-Timestamp" Then
                Dim arr2 As String() = coll.GetValues(i)
                For j = 0 To arr2.GetUpperBound(0)
                    loResult.Request_Timestamp = Server.HtmlEncode(arr2(j))
                Next
            End If
            If arr1(i) = "Request-Id" Then
                Dim arr2 As String() = coll.GetValues(i)
                For j = 0 To arr2.GetUpperBound(0)
                    loResult.Request_Id = Server.HtmlEncode(arr2(j))
                Next
            End If
            If arr1(i) = "Client-Id" Then
                Dim arr2 As String() = coll.GetValues(i)
                For j = 0 To arr2.GetUpperBound(0)
                    loResult.Client_Id = Server.HtmlEncode(arr2(j))
                Next
            End If
        Next
        Return loResult
    End Function

    Public Function getCredential(poPar As String) As DOKU_CREDENTIAL_DTO
        Dim loEx As R_Exception = New R_Exception
        Dim loResult As CONFIG_JOKUL_ResultDTO = New CONFIG_JOKUL_ResultDTO
        Dim loJokul As JokulCLS = New JokulCLS
        Dim loConfigJokul As CONFIG_JOKUL_DTO = New CONFIG_JOKUL_DTO
        Dim loCredential As DOKU_CREDENTIAL_DTO = New DOKU_CREDENTIAL_DTO
        Try
            loConfigJokul.CPROPERTY_ID = poPar
            loResult = loJokul.GetPropertyConfigJokul(loConfigJokul)
            loCredential.CCLIENT_ID = loResult.CCLIENT_ID
            loCredential.CCLIENT_SECRET_KEY = loResult.CCLIENT_SECRET_KEY
            loCredential.CJOKUL_API_URL = loResult.CJOKUL_API_URL
            loCredential.CJOKUL_PAYMENT_PATH = loResult.CJOKUL_PAYMENT_PATH
            loCredential.CJOKUL_CHEKCSTATUS_PATH = loResult.CJOKUL_CHECKSTATUS_PATH
            loCredential.CBASH_URL_DOMAIN = loResult.CBASH_URL_DOMAIN
            loCredential.CSUCCESS_PATH = loResult.CSUCCESS_PATH
            loCredential.CFAILED_PATH = loResult.CFAILED_PATH
            loCredential.CEXPIRED_TIME = Convert.ToInt32(loResult.CEXPIRED_TIME)
            loCredential.CCURRENCY_CODE = loResult.CCURRENCY_CODE
            loCredential.CADDRESS = loResult.CADDRESS
            loCredential.CCOUNTRY = loResult.CCOUNTRY
            loCredential.CLANGUAGE_ID = loResult.CLANGUAGE_ID

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loCredential
    End Function
End Class
