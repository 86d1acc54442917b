Imports System.Web.Http
Imports EmailPaymentBack
Imports JokulBack
Imports R_Common

Namespace Controllers
    ''' <summary>
    ''' Actions answer POST at api/JokulCheckout/ plus the Route name. JokulGeneratePaymentCode,
    ''' JokulCheckStatus and tesSendMail first resolve Jokul credentials through getCredential,
    ''' keyed by the request's CREF_CO_ID.
    ''' </summary>
    <RoutePrefix("api/JokulCheckout")>
    Public Class JokulCheckoutController
        Inherits ApiController

        <Route("JokulGeneratePaymentCode")>
        <HttpPost>
        Public Function JokulGeneratePaymentCode(<FromBody()> ByVal poParam As PaymentDTO) As JOKUL_PAYMENT_RESULT_DTO
            Dim loCls As New JokulCLS()
            Dim loEx As New R_Exception()
            Dim loRtn As New JOKUL_PAYMENT_RESULT_DTO()
            Dim loCredential As New DOKU_CREDENTIAL_DTO()

            Try
                ' A failure in getCredential is caught here like one from JokulCLS. loRtn then
                ' stays the empty instance created above.
                loCredential = getCredential(poParam.CREF_CO_ID)
                loRtn = loCls.JokulGeneratePaymentCode(poParam, loCredential)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        <Route("JokulCheckStatus")>
        <HttpPost>
        Public Function JokulCheckStatus(<FromBody()> ByVal poParam As JokulStatusRequestParamDTO) As CheckStatusRtnDTO
            Dim loCls As New JokulCLS()
            Dim loEx As New R_Exception()
            ' On failure, loFinalRtn.NotifyBody is never assigned, so the error answer carries
            ' only errorJokul and leaves NotifyBody at CheckStatusRtnDTO's default.
            Dim loRtn As New NotifyBodyDTO()
            Dim loFinalRtn As New CheckStatusRtnDTO()
            Dim loCredential As New DOKU_CREDENTIAL_DTO()
            Dim loJokulError As New JokulStatusError()
            Try
                loCredential = getCredential(poParam.CREF_CO_ID)
                loRtn = loCls.JokulCheckStatus(poParam, loCredential)
                loFinalRtn.NotifyBody = loRtn
            Catch ex As Exception
                loEx.Add(ex)
                ' Only the first collected error's description is read. If it parses as JSON into
                ' JokulStatusError, the failure is returned as data in errorJokul instead of being
                ' thrown, so callers see the Jokul status error in a normal response.
                Try
                    loJokulError = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JokulStatusError)(loEx.ErrorList(0).ErrDescp.ToString())
                Catch loJsonEx As Newtonsoft.Json.JsonException
                    ' Error text that is not valid JSON falls back to raising the collected
                    ' exception, the same as the other actions.
                    loEx.ThrowExceptionIfErrors()
                End Try
                loFinalRtn.errorJokul = loJokulError

                ' Returning from inside Catch skips the ThrowExceptionIfErrors call below, so a
                ' parsed Jokul error is never raised.
                Return loFinalRtn
            End Try

            ' This line is only reached after a successful status check, when nothing has been
            ' added to loEx.
            loEx.ThrowExceptionIfErrors()
            Return loFinalRtn

        End Function

        <Route("getBookingInfoJokul")>
        <HttpPost>
        Public Function getBookingInfoJokul(ByVal poPar As DetailDTO) As DetailResultDTO
            Dim loEx As New R_Exception()
            Dim loRtn As New DetailResultDTO()

            Dim loEmailCls As New paymentEmailCLS()
            Try

                ' Booking info comes from paymentEmailCLS, not JokulCLS, and needs no credential
                ' lookup.
                loRtn = loEmailCls.getBookingInfoJokul(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

        'Gabisa dipakai ke Other CLS, karena tidak bisa protected modifier
        Public Function getCredential(ByVal poPar As String) As DOKU_CREDENTIAL_DTO
            Dim loEx As New R_Exception()
            Dim loConfigResult As New CONFIG_JOKUL_ResultDTO()


            Dim loCls As New JokulCLS()
            Dim loParam As New CONFIG_JOKUL_DTO()
            Dim loCredential As New DOKU_CREDENTIAL_DTO()

            Try
                ' The incoming string is used as the property ID for the Jokul config lookup.
                ' Callers pass their CREF_CO_ID here.
                loParam.CPROPERTY_ID = poPar

                loConfigResult = loCls.GetPropertyConfigJokul(loParam)

                ' Fields are copied one by one from the config result into the credential DTO
                ' given to JokulCLS. CJOKUL_CHECKSTATUS_PATH lands in the field spelled
                ' CJOKUL_CHEKCSTATUS_PATH.
                loCredential.CCLIENT_ID = loConfigResult.CCLIENT_ID
                loCredential.CCLIENT_SECRET_KEY = loConfigResult.CCLIENT_SECRET_KEY
                loCredential.CJOKUL_API_URL = loConfigResult.CJOKUL_API_URL
                loCredential.CJOKUL_PAYMENT_PATH = loConfigResult.CJOKUL_PAYMENT_PATH
                loCredential.CJOKUL_CHEKCSTATUS_PATH = loConfigResult.CJOKUL_CHECKSTATUS_PATH
                loCredential.CBASH_URL_DOMAIN = loConfigResult.CBASH_URL_DOMAIN
                loCredential.CSUCCESS_PATH = loConfigResult.CSUCCESS_PATH
                loCredential.CFAILED_PATH = loConfigResult.CFAILED_PATH
                ' Only the expiry time changes type. A value Convert.ToInt32 rejects throws here
                ' and ends up in loEx like any other failure.
                loCredential.CEXPIRED_TIME = Convert.ToInt32(loConfigResult.CEXPIRED_TIME)
                loCredential.CCURRENCY_CODE = loConfigResult.CCURRENCY_CODE
                loCredential.CADDRESS = loConfigResult.CADDRESS
                loCredential.CCOUNTRY = loConfigResult.CCOUNTRY
                loCredential.CLANGUAGE_ID = loConfigResult.CLANGUAGE_ID
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loCredential

        End Function

        <Route("tesSendMail")>
        <HttpPost>
        Public Function tesSendMail(<FromBody()> ByVal poParam As PaymentDTO)
            Dim loCls As New JokulCLS()
            Dim loEx As New R_Exception()
            Dim loEmailCls As New paymentEmailCLS()
            Dim loparam As New paymentEmailDTO
            Dim loCredential As New DOKU_CREDENTIAL_DTO()

            Try
                ' Credentials are fetched here only to supply CLANGUAGE_ID for the email.
                loCredential = getCredential(poParam.CREF_CO_ID)

                ' Only the company, language, amount and reference come from the request; the code
                ' fields are sent as empty strings.
                loparam.CURL_JOKUL = ""
                loparam.CCOMPANY_ID = poParam.CREF_CO_ID
                loparam.CDRIVING_RANGE_CODE = ""
                loparam.CAGENT_CODE = ""
                loparam.CLANGUAGE_ID = loCredential.CLANGUAGE_ID

                loparam.CONLINE_BOOKING_CODE = ""
                loparam.CMEMBER_ID = ""
                ' CStr turns IAMOUNT into text, e.g. 150000 becomes "150000", using the current
                ' culture for any decimal part.
                loparam.CAMOUNT = CStr(poParam.IAMOUNT)
                loparam.CGUID = poParam.CREF_NO
                loEmailCls.paymentEmailSuccess(loparam)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return Nothing

        End Function

        ''' <summary>
        ''' This method has HttpPost but no Route attribute, unlike the other actions here. It
        ''' forwards the body unchanged to paymentEmail and returns Nothing.
        ''' </summary>
        <HttpPost()>
        Public Function MailCreateReservation(<FromBody()> ByVal poParam As paymentEmailDTO)
            Dim loEx As New R_Exception()
            Dim loEmailCls As New paymentEmailCLS()

            Try
                loEmailCls.paymentEmail(poParam)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return Nothing

        End Function
    End Class
End Namespace
