' Exposes facility-booking operations as POST endpoints under api/BFM20101, and each action builds
' a fresh WSV00100CLS, passes the request DTO to the service method of the same name and returns
' its result. Every action handles errors the same way: exceptions are collected into an
' R_Exception inside the try block and raised afterwards by ThrowExceptionIfErrors, so a value is
' returned only when the service call succeeded. maintainBookingFacility goes further. When the
' saved booking needs payment, it loads the property's payment configuration through
' getCredential, asks JokulCLS for a payment link and mails that link through paymentEmailCLS.
Imports System.Web.Http
Imports R_Common
Imports System.Web
Imports JokulBack
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net.Http
Imports System.Web.Http.Description
Imports GalteLio.GalteLiopar
Imports EmailPaymentBack
Imports GalteLio.GalteLioService
Imports TokenManagementBack

Namespace Controllers
    <RoutePrefix("api/BFM20101")>
    Public Class BFM20101Controller
        Inherits ApiController
        ''' <summary>
        ''' No state is kept between requests: the service object is created for each call, and the
        ''' empty list assigned first is replaced by whatever the service returns.
        ''' </summary>
        <Route("getFacilityList"), HttpPost>
        Function getFacilityList(ByVal poPar As getFacilityListDTO) As List(Of getFacilityListResultDTO)

            ' Errors are collected here rather than thrown from the catch, so the throw happens in
            ' one place after the try block.
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getFacilityListResultDTO)
            Dim loCls As New WSV00100CLS

            Try
                loRtn = loCls.getFacilityList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn
        End Function
        <Route("getUnitTenant"), HttpPost>
        Function getUnitTenant(ByVal poPar As getUnitTenantDTO) As List(Of getUnitTenantResultDTO)

            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getUnitTenantResultDTO)
            Dim loCls As New WSV00100CLS

            Try
                loRtn = loCls.getUnitTenant(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn
        End Function
        ''' <summary>
        ''' Saves or updates a booking first. Only if the service then reports LNEED_PAYMENT does it
        ''' create a payment request and send a payment email, and on that path the returned DTO is
        ''' the service result with CURL_JOKUL filled in.
        ''' </summary>
        <Route("maintainBookingFacility"), HttpPost>
        Function maintainBookingFacility(ByVal poPar As maintainBookingFacilityDTO) As maintainBookingFacilityResultDTO

            Dim loEx As New R_Exception
            Dim loRtn As New maintainBookingFacilityResultDTO
            Dim loCls As New WSV00100CLS
            Dim loCtrPayment As New JokulCLS
            Dim loPayment As New JokulBack.PaymentDTO
            Dim loResult As New JokulBack.JOKUL_PAYMENT_RESULT_DTO
            Dim loCredential As New JokulBack.DOKU_CREDENTIAL_DTO
            Dim loEmail As New EmailPaymentBack.paymentEmailCLS
            Dim loEmailDTO As New EmailPaymentBack.paymentEmailDTO

            Try

                ' The booking call runs before any payment step, so a failure later in the payment
                ' or email steps reaches the caller as an error even though this call has already
                ' completed.
                loRtn = loCls.maintainBookingFacility(poPar)

                If loRtn.LNEED_PAYMENT = True Then

                    ' Credentials and payment settings are kept per property, keyed by
                    ' CPROPERTY_ID, and they also supply the currency, company address, country
                    ' and language used below.
                    loCredential = getCredential(poPar.CPROPERTY_ID)

                    Dim lcPhone As String = ""
                    ' In VB a Nothing string equals "", so a missing or empty phone number, or one
                    ' shorter than six characters (for example "12345"), is replaced by a fixed
                    ' substitute; OrElse keeps Length from being read on Nothing.
                    If poPar.CGUEST_PHONE_NO = "" OrElse poPar.CGUEST_PHONE_NO.Length < 6 Then
                        lcPhone = "1234567891011"
                    Else
                        lcPhone = poPar.CGUEST_PHONE_NO
                    End If

                    loPayment.CLOGIN_ID = poPar.CUSER_LOGIN_ID
                    loPayment.CREQUEST_TIMESTAMP = "" '(Optional this field is required if request header send it)
                    loPayment.CREQUEST_SIGNATURE = "" '(Optional this field is required if request header send it)
                    loPayment.CREQUEST_TYPE = "BOOKING_FACILITY"
                    loPayment.CREF_CO_ID = poPar.CPROPERTY_ID
                    ' The booking's CGUID becomes the payment reference and is used again below as
                    ' the online booking code in the email, which ties the payment, the email and
                    ' the booking together.
                    loPayment.CREF_NO = loRtn.CGUID
                    loPayment.CCURRENCY_CODE = loCredential.CCURRENCY_CODE 'IDR/ MYR
                    ' If the fee is a fractional number, Convert.ToInt32 rounds to the nearest
                    ' whole number with ties to even (10.5 gives 10, 11.5 gives 12), and a value
                    ' outside the Int32 range throws, which ends in the catch below.
                    loPayment.IAMOUNT = Convert.ToInt32(loRtn.NTOTAL_BOOKING_FEE)
                    loPayment.CREQUEST_ID = ""
                    loPayment.CWEB_APP = "BOOKING_FACILITY"
                    loPayment.CDRIVING_RANGE_CODE = "" '(leave it blank)
                    loPayment.CAGENT_CODE = "" '(leave it blank)
                    loPayment.CCUSTOMERNAME = loRtn.CCUSTOMER_NAME
                    loPayment.CEMAIL = poPar.CBOOKING_EMAIL_ADDRESS
                    loPayment.CPHONE = lcPhone 'Perlu konversi No Telp jika belum ada 
                    loPayment.CADDRESS = loCredential.CADDRESS '(isi Company Address) 
                    loPayment.CCOUNTRY = loCredential.CCOUNTRY 'MY/ID (BL country code)

                    ' The payment link, and the amount and request id used for the email, all come
                    ' from this response; a result without response, payment, order or headers
                    ' makes the reads below throw and ends in the catch.
                    loResult = loCtrPayment.JokulGeneratePaymentCode(loPayment, loCredential)

                    loRtn.CURL_JOKUL = loResult.response.payment.url

                    loEmailDTO.CURL_JOKUL = loRtn.CURL_JOKUL
                    loEmailDTO.CCOMPANY_ID = poPar.CPROPERTY_ID
                    loEmailDTO.CDRIVING_RANGE_CODE = ""
                    loEmailDTO.CAGENT_CODE = ""
                    loEmailDTO.CLANGUAGE_ID = loCredential.CLANGUAGE_ID
                    loEmailDTO.CONLINE_BOOKING_CODE = loRtn.CGUID
                    loEmailDTO.CMEMBER_ID = poPar.CBOOKING_EMAIL_ADDRESS
                    loEmailDTO.CAMOUNT = loResult.response.order.amount
                    ' The email's CGUID is the payment request id from the gateway response, not
                    ' the booking GUID set on CONLINE_BOOKING_CODE.
                    loEmailDTO.CGUID = loResult.response.headers.request_id

                    ' The email is sent only after the link has been stored on loRtn, and if
                    ' sending fails the caller gets the error rather than the link.
                    loEmail.paymentEmail(loEmailDTO)

                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn
        End Function
        <Route("getBookingFacilityList"), HttpPost>
        Function getBookingFacilityList(ByVal poPar As getBookingFacilityListDTO) As List(Of getBookingFacilityListResultDTO)

            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getBookingFacilityListResultDTO)
            Dim loCls As New WSV00100CLS

            Try
                loRtn = loCls.getBookingFacilityList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn
        End Function
        <Route("getBookingFacilityDetail"), HttpPost>
        Function getBookingFacilityDetail(ByVal poPar As getBookingFacilityDetailDTO) As getBookingFacilityDetailResultDTO

            Dim loEx As New R_Exception
            Dim loRtn As New getBookingFacilityDetailResultDTO
            Dim loCls As New WSV00100CLS

            Try
                loRtn = loCls.getBookingFacilityDetail(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn
        End Function
        <Route("getFacilityVenue"), HttpPost>
        Function getFacilityVenue(ByVal poPar As getFacilityVenueDTO) As List(Of getFacilityVenueResultDTO)

            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getFacilityVenueResultDTO)
            Dim loCls As New WSV00100CLS

            Try
                loRtn = loCls.getFacilityVenue(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn
        End Function
        <Route("getFacilityAvailableSlot"), HttpPost>
        Function getFacilityAvailableSlot(ByVal poPar As getFacilityAvailableSlotDTO) As List(Of getFacilityAvailableSlotResultDTO)

            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getFacilityAvailableSlotResultDTO)
            Dim loCls As New WSV00100CLS

            Try
                loRtn = loCls.getFacilityAvailableSlot(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn
        End Function
        ''' <summary>
        ''' This action has no return value, so Web API answers a successful call with an empty
        ''' body; failures come out through ThrowExceptionIfErrors as in the other actions.
        ''' </summary>
        <Route("rescheduleBookingFacility"), HttpPost>
        Sub rescheduleBookingFacility(ByVal poPar As rescheduleBookingFacilityDTO)

            Dim loEx As New R_Exception
            Dim loCls As New WSV00100CLS

            Try
                loCls.rescheduleBookingFacility(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Sub
        ''' <summary>
        ''' Uses the function name as its return variable: it is set to an empty DTO first and then
        ''' to the service result, which is what the caller receives.
        ''' </summary>
        <Route("getTotalBookingFee"), HttpPost>
        Function getTotalBookingFee(ByVal poPar As getTotalBookingFeeDTO) As getTotalBookingFeeResultDTO

            Dim loEx As New R_Exception
            getTotalBookingFee = New getTotalBookingFeeResultDTO
            Dim loCls As New WSV00100CLS

            Try
                getTotalBookingFee = loCls.getTotalBookingFee(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Function
        <Route("cancelBookingFacility"), HttpPost>
        Sub cancelBookingFacility(ByVal poPar As cancelBookingFacilityDTO)

            Dim loEx As New R_Exception
            Dim loCls As New WSV00100CLS

            Try
                loCls.cancelBookingFacility(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Sub
        <Route("checkinBookingFacility"), HttpPost>
        Function checkinBookingFacility(ByVal poPar As checkinBookingFacilityDTO) As checkinBookingFacilityResultDTO

            Dim loEx As New R_Exception
            Dim loRtn As New checkinBookingFacilityResultDTO
            Dim loCls As New WSV00100CLS

            Try
                loRtn = loCls.checkinBookingFacility(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn
        End Function
        <Route("getTenantProperty"), HttpPost>
        Function getTenantProperty(ByVal poPar As getTenantPropertyDTO) As List(Of getTenantPropertyResultDTO)

            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getTenantPropertyResultDTO)
            Dim loCls As New WSV00100CLS

            Try
                loRtn = loCls.getTenantProperty(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn
        End Function
        ''' <summary>
        ''' Has no Route attribute. maintainBookingFacility calls it to turn the property's stored
        ''' payment configuration into the credential DTO that JokulCLS expects, copying the fields
        ''' one by one.
        ''' </summary>
        Function getCredential(ByVal poPar As String) As JokulBack.DOKU_CREDENTIAL_DTO
            getCredential = New JokulBack.DOKU_CREDENTIAL_DTO
            Dim loEx As New R_Exception
            Dim loConfig As New JokulBack.CONFIG_JOKUL_ResultDTO
            Dim loJokulCls As New JokulCLS
            Dim loParam As New JokulBack.CONFIG_JOKUL_DTO

            Try
                loParam.CPROPERTY_ID = poPar
                loConfig = loJokulCls.GetPropertyConfigJokul(loParam)

                getCredential.CCLIENT_ID = loConfig.CCLIENT_ID
                getCredential.CCLIENT_SECRET_KEY = loConfig.CCLIENT_SECRET_KEY
                getCredential.CJOKUL_API_URL = loConfig.CJOKUL_API_URL
                getCredential.CJOKUL_PAYMENT_PATH = loConfig.CJOKUL_PAYMENT_PATH
                getCredential.CJOKUL_CHEKCSTATUS_PATH = loConfig.CJOKUL_CHECKSTATUS_PATH
                getCredential.CBASH_URL_DOMAIN = loConfig.CBASH_URL_DOMAIN
                getCredential.CSUCCESS_PATH = loConfig.CSUCCESS_PATH
                getCredential.CFAILED_PATH = loConfig.CFAILED_PATH
                ' CEXPIRED_TIME is converted with Convert.ToInt32, and a value that cannot be
                ' converted throws and is raised by ThrowExceptionIfErrors, so
                ' maintainBookingFacility stops before any payment request is made.
                getCredential.CEXPIRED_TIME = Convert.ToInt32(loConfig.CEXPIRED_TIME)
                getCredential.CCURRENCY_CODE = loConfig.CCURRENCY_CODE
                getCredential.CADDRESS = loConfig.CADDRESS
                getCredential.CCOUNTRY = loConfig.CCOUNTRY
                getCredential.CLANGUAGE_ID = loConfig.CLANGUAGE_ID

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Function
    End Class
End Namespace
