Imports R_Common
Imports System.Web.Http

Imports BFM10100Model
Imports GalteLio.Models
Imports R_BackEnd
Imports R_Storage
Imports System.Transactions

Imports BFM10100Back
Imports R_Front_WebAPI

Namespace Controllers

    ''' <summary>
    ''' Every route below is an HTTP POST under the api/BFM10101 prefix. Each endpoint builds its
    ''' own WSV00100CLS per call, so requests share no state. Exceptions are gathered in an
    ''' R_Exception rather than escaping the Try block, and ThrowExceptionIfErrors is called before
    ''' the method returns.
    ''' </summary>
    <RoutePrefix("api/BFM10101")>
    Public Class BFM10101Controller
        Inherits ApiController

        ''' <summary>
        ''' Pass-through to the back end. loRtn starts as an empty list and is replaced by whatever
        ''' getFacilityList returns, so the caller gets the back end's list unchanged.
        ''' </summary>
        <Route("getFacilityList"), HttpPost>
        Public Function getFacilityList(poPar As getFacilityListDTO) As List(Of getFacilityListResultDTO)
            Dim loGlobalEx As New R_Exception
            Dim loRtn As New List(Of getFacilityListResultDTO)
            Dim loBack As New WSV00100CLS

            Try
                loRtn = loBack.getFacilityList(poPar)
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            loGlobalEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

        ''' <summary>
        ''' Same pattern as getFacilityList: the DTO goes straight to WSV00100CLS.getUnitTenant and
        ''' its list is returned as is.
        ''' </summary>
        <Route("getUnitTenant"), HttpPost>
        Public Function getUnitTenant(poPar As getUnitTenantDTO) As List(Of getUnitTenantResultDTO)
            Dim loGlobalEx As New R_Exception
            Dim loRtn As New List(Of getUnitTenantResultDTO)
            Dim loBack As New WSV00100CLS

            Try
                loRtn = loBack.getUnitTenant(poPar)
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            loGlobalEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function


        ''' <summary>
        ''' Saves the booking first. Only when the back end sets LNEED_PAYMENT does it request a
        ''' payment URL from Jokul and send the payment email. The order matters because the payment
        ''' reference (CGUID), amount (NTOTAL_BOOKING_FEE) and customer name all come from the saved
        ''' booking's result.
        ''' </summary>
        <Route("maintainBookingFacility"), HttpPost>
        Public Function maintainBookingFacility(poPar As maintainBookingFacilityDTO) As maintainBookingFacilityResultDTO
            Dim loGlobalEx As New R_Exception
            Dim loRtn As New maintainBookingFacilityResultDTO
            Dim loBack As New WSV00100CLS
            Dim loJokulCls As New JokulBack.JokulCLS
            Dim loTrans As New JokulBack.PaymentDTO
            Dim loRsltGenJokulPayment As New JokulBack.JOKUL_PAYMENT_RESULT_DTO
            Dim loCredentialRslt As New JokulBack.DOKU_CREDENTIAL_DTO

            Dim loEmailCls As New EmailPaymentBack.paymentEmailCLS
            Dim loParamEmail As New EmailPaymentBack.paymentEmailDTO

            Try
                ' This runs before any payment step. If credential lookup, payment generation or
                ' the email fails later, the booking call has already run, and here the error is
                ' only collected.
                loRtn = loBack.maintainBookingFacility(poPar)

                ' When LNEED_PAYMENT is false, the back end's result is returned with CURL_JOKUL
                ' untouched and no email is sent.
                If loRtn.LNEED_PAYMENT = True Then
                    'Generate Payment Code
                    'Get Credential
                    loCredentialRslt = getCredential(poPar.CPROPERTY_ID)

                    ' The credentials fetched just above for CPROPERTY_ID supply the currency,
                    ' address and country for the payment request and the language for the email.
                    Dim lcPhoneNo As String = ""

                    ' A Nothing phone compares equal to "" under VB string rules, so OrElse stops
                    ' before .Length is read. A number shorter than six characters, such as
                    ' "12345" (5), is replaced by the fixed value, while "123456" (6) is sent as
                    ' entered.
                    If poPar.CGUEST_PHONE_NO = "" OrElse poPar.CGUEST_PHONE_NO.Length < 6 Then
                        lcPhoneNo = "1234567891011"
                    Else
                        lcPhoneNo = poPar.CGUEST_PHONE_NO

                    End If

                    'Parameter
                    loTrans.CLOGIN_ID = poPar.CUSER_LOGIN_ID
                    ' Timestamp, signature and request ID are left empty; this method sets none of
                    ' them itself.
                    loTrans.CREQUEST_TIMESTAMP = ""
                    loTrans.CREQUEST_SIGNATURE = ""
                    ' CREQUEST_TYPE and CWEB_APP both carry the literal "BOOKING_FACILITY".
                    loTrans.CREQUEST_TYPE = "BOOKING_FACILITY"
                    loTrans.CREF_CO_ID = poPar.CPROPERTY_ID
                    ' The booking's CGUID is the payment reference. It is reused below as
                    ' CONLINE_BOOKING_CODE in the email, which ties the payment and the email to
                    ' the same booking.
                    loTrans.CREF_NO = loRtn.CGUID
                    loTrans.CCURRENCY_CODE = loCredentialRslt.CCURRENCY_CODE
                    ' The amount charged is the back end's NTOTAL_BOOKING_FEE. The email amount
                    ' comes from the gateway's order.amount instead.
                    loTrans.IAMOUNT = loRtn.NTOTAL_BOOKING_FEE
                    loTrans.CREQUEST_ID = ""
                    loTrans.CWEB_APP = "BOOKING_FACILITY"
                    loTrans.CDRIVING_RANGE_CODE = ""
                    loTrans.CAGENT_CODE = ""
                    loTrans.CCUSTOMERNAME = loRtn.CCUSTOMER_NAME
                    loTrans.CEMAIL = poPar.CBOOKING_EMAIL_ADDRESS
                    ' Uses lcPhoneNo rather than the raw guest phone, so a short or missing number
                    ' goes out as the fixed value chosen above.
                    loTrans.CPHONE = lcPhoneNo
                    loTrans.CADDRESS = loCredentialRslt.CADDRESS
                    loTrans.CCOUNTRY = loCredentialRslt.CCOUNTRY

                    ' The reads below dereference the response's payment, order and headers
                    ' objects. If any is missing, an exception is raised and lands in the Catch.
                    loRsltGenJokulPayment = loJokulCls.JokulGeneratePaymentCode(loTrans, loCredentialRslt)

                    '======Update Data Unit======
                    loRtn.CURL_JOKUL = loRsltGenJokulPayment.response.payment.url

                    '======Email Payment======
                    loParamEmail.CURL_JOKUL = loRtn.CURL_JOKUL
                    ' The email is keyed to the property ID as company ID. Driving range and agent
                    ' codes are blank, as in the payment request.
                    loParamEmail.CCOMPANY_ID = poPar.CPROPERTY_ID
                    loParamEmail.CDRIVING_RANGE_CODE = ""
                    loParamEmail.CAGENT_CODE = ""
                    loParamEmail.CLANGUAGE_ID = loCredentialRslt.CLANGUAGE_ID
                    loParamEmail.CONLINE_BOOKING_CODE = loRtn.CGUID
                    ' The booking email address is passed as CMEMBER_ID.
                    loParamEmail.CMEMBER_ID = poPar.CBOOKING_EMAIL_ADDRESS
                    loParamEmail.CAMOUNT = loRsltGenJokulPayment.response.order.amount
                    ' CGUID in the email carries the gateway's request_id, not the booking CGUID,
                    ' which goes in CONLINE_BOOKING_CODE.
                    loParamEmail.CGUID = loRsltGenJokulPayment.response.headers.request_id

                    ' Sent last, after CURL_JOKUL is set on loRtn. A failing email therefore
                    ' leaves the URL in place while its error is collected.
                    loEmailCls.paymentEmail(loParamEmail)

                End If
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            ' Any error from the booking, payment or email steps reaches ThrowExceptionIfErrors
            ' here before loRtn is returned.
            loGlobalEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

        ''' <summary>
        ''' Pass-through: the list from getBookingFacilityList is returned unchanged.
        ''' </summary>
        <Route("getBookingFacilityList"), HttpPost>
        Public Function getBookingFacilityList(poPar As getBookingFacilityListDTO) As List(Of getBookingFacilityListResultDTO)
            Dim loGlobalEx As New R_Exception
            Dim loRtn As New List(Of getBookingFacilityListResultDTO)
            Dim loBack As New WSV00100CLS

            Try
                loRtn = loBack.getBookingFacilityList(poPar)
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            loGlobalEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function


        ''' <summary>
        ''' Returns the single detail record from the back end as is.
        ''' </summary>
        <Route("getBookingFacilityDetail"), HttpPost>
        Public Function getBookingFacilityDetail(poPar As getBookingFacilityDetailDTO) As getBookingFacilityDetailResultDTO
            Dim loGlobalEx As New R_Exception
            Dim loRtn As New getBookingFacilityDetailResultDTO
            Dim loBack As New WSV00100CLS

            Try
                loRtn = loBack.getBookingFacilityDetail(poPar)
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            loGlobalEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function


        ''' <summary>
        ''' Pass-through list of venues for the given DTO.
        ''' </summary>
        <Route("getFacilityVenue"), HttpPost>
        Public Function getFacilityVenue(poPar As getFacilityVenueDTO) As List(Of getFacilityVenueResultDTO)
            Dim loGlobalEx As New R_Exception
            Dim loRtn As New List(Of getFacilityVenueResultDTO)
            Dim loBack As New WSV00100CLS

            Try
                loRtn = loBack.getFacilityVenue(poPar)
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            loGlobalEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

        ''' <summary>
        ''' Slot availability is worked out entirely by WSV00100CLS.getFacilityAvailableSlot; this
        ''' endpoint only relays it.
        ''' </summary>
        <Route("getFacilityAvailableSlot"), HttpPost>
        Public Function getFacilityAvailableSlot(poPar As getFacilityAvailableSlotDTO) As List(Of getFacilityAvailableSlotResultDTO)
            Dim loGlobalEx As New R_Exception
            Dim loRtn As New List(Of getFacilityAvailableSlotResultDTO)
            Dim loBack As New WSV00100CLS

            Try
                loRtn = loBack.getFacilityAvailableSlot(poPar)
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            loGlobalEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

        ''' <summary>
        ''' Returns no result. The caller sees success only as the absence of an error from
        ''' ThrowExceptionIfErrors.
        ''' </summary>
        <Route("rescheduleBookingFacility"), HttpPost>
        Public Sub rescheduleBookingFacility(poPar As rescheduleBookingFacilityDTO)
            Dim loGlobalEx As New R_Exception
            Dim loBack As New WSV00100CLS

            Try
                loBack.rescheduleBookingFacility(poPar)
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            loGlobalEx.ThrowExceptionIfErrors()
        End Sub

        ''' <summary>
        ''' The fee is computed by the back end; this endpoint only relays it.
        ''' </summary>
        <Route("getTotalBookingFee"), HttpPost>
        Public Function getTotalBookingFee(poPar As getTotalBookingFeeDTO) As getTotalBookingFeeResultDTO
            Dim loGlobalEx As New R_Exception
            Dim loRtn As New getTotalBookingFeeResultDTO
            Dim loBack As New WSV00100CLS

            Try
                loRtn = loBack.getTotalBookingFee(poPar)
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            loGlobalEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

        ''' <summary>
        ''' Like rescheduleBookingFacility, it returns nothing and signals failure only through
        ''' collected exceptions.
        ''' </summary>
        <Route("cancelBookingFacility"), HttpPost>
        Public Sub cancelBookingFacility(poPar As cancelBookingFacilityDTO)
            Dim loGlobalEx As New R_Exception
            Dim loBack As New WSV00100CLS

            Try
                loBack.cancelBookingFacility(poPar)
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            loGlobalEx.ThrowExceptionIfErrors()
        End Sub

        ''' <summary>
        ''' Fetches the rules, then swaps each image ID token in CRULES_DESCRIPTION for its URL so
        ''' the caller receives text that is ready to render.
        ''' </summary>
        <Route("getFacilityRules"), HttpPost>
        Public Function getFacilityRules(poPar As getFacilityRulesDTO) As getFacilityRulesResultDTO
            Dim loGlobalEx As New R_Exception
            Dim loRtn As New getFacilityRulesResultDTO()
            Dim loBck As New WSV00100CLS()
            Dim loRtnImg As New List(Of getFacilityRulesImgIdURLList)

            Try

                loRtn = loBck.GetFacilityRules(poPar)
                ' A Nothing result skips all processing and is returned as Nothing.
                If loRtn IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(loRtn.CRULES_CODE) Then
                        ' Writes the rules code back into the caller's DTO, because
                        ' GetImgIdURLDataRules takes that same DTO as its input.
                        poPar.CRULES_CODE = loRtn.CRULES_CODE
                        loRtnImg = loBck.GetImgIdURLDataRules(poPar)
                    End If
                    ' With a blank CRULES_CODE, loRtnImg stays the empty list created above, so no
                    ' replacement happens.
                    If loRtnImg.Count > 0 Then
                        For Each ImgData As getFacilityRulesImgIdURLList In loRtnImg
                            If Not String.IsNullOrWhiteSpace(loRtn.CRULES_DESCRIPTION) Then
                                ' Replacements run in list order on the accumulated text, so each
                                ' one sees the result of the ones before it. A Nothing CURL_DATA
                                ' removes the ID's occurrences, and an empty CIMAGE_ID makes
                                ' String.Replace throw, which the Catch collects.
                                loRtn.CRULES_DESCRIPTION = loRtn.CRULES_DESCRIPTION.Replace(ImgData.CIMAGE_ID, ImgData.CURL_DATA)
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try
            loGlobalEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        ''' <summary>
        ''' Has no route attribute. maintainBookingFacility calls it to read a property's Jokul
        ''' configuration and copy it, field by field, into the DOKU_CREDENTIAL_DTO that
        ''' JokulGeneratePaymentCode takes.
        ''' </summary>
        Public Function getCredential(poPar As String) As JokulBack.DOKU_CREDENTIAL_DTO
            Dim loGlobalEx As New R_Exception
            Dim loRtnCredence As New JokulBack.CONFIG_JOKUL_ResultDTO
            Dim loJokulCls As New JokulBack.JokulCLS
            Dim loParamGetCredence As New JokulBack.CONFIG_JOKUL_DTO
            Dim loCredentialRslt As New JokulBack.DOKU_CREDENTIAL_DTO

            Try
                ' CPROPERTY_ID is the only lookup key passed to GetPropertyConfigJokul.
                loParamGetCredence.CPROPERTY_ID = poPar
                loRtnCredence = loJokulCls.GetPropertyConfigJokul(loParamGetCredence)

                'Assign Credential
                loCredentialRslt.CCLIENT_ID = loRtnCredence.CCLIENT_ID
                ' If GetPropertyConfigJokul returns Nothing, the first field read throws. That
                ' exception is collected and handed to ThrowExceptionIfErrors below.
                loCredentialRslt.CCLIENT_SECRET_KEY = loRtnCredence.CCLIENT_SECRET_KEY
                loCredentialRslt.CJOKUL_API_URL = loRtnCredence.CJOKUL_API_URL
                loCredentialRslt.CJOKUL_PAYMENT_PATH = loRtnCredence.CJOKUL_PAYMENT_PATH
                ' Source and target property names are spelled differently; this line maps one to
                ' the other.
                loCredentialRslt.CJOKUL_CHEKCSTATUS_PATH = loRtnCredence.CJOKUL_CHECKSTATUS_PATH
                loCredentialRslt.CBASH_URL_DOMAIN = loRtnCredence.CBASH_URL_DOMAIN
                loCredentialRslt.CSUCCESS_PATH = loRtnCredence.CSUCCESS_PATH
                loCredentialRslt.CFAILED_PATH = loRtnCredence.CFAILED_PATH
                loCredentialRslt.CEXPIRED_TIME = loRtnCredence.CEXPIRED_TIME

                ' These four fields are not gateway settings. maintainBookingFacility reads
                ' currency, address and country for the payment request and the language ID for
                ' the email.
                loCredentialRslt.CCURRENCY_CODE = loRtnCredence.CCURRENCY_CODE
                loCredentialRslt.CADDRESS = loRtnCredence.CADDRESS
                loCredentialRslt.CCOUNTRY = loRtnCredence.CCOUNTRY
                loCredentialRslt.CLANGUAGE_ID = loRtnCredence.CLANGUAGE_ID

            Catch ex As Exception
                loGlobalEx.Add(ex)
            End Try

            ' Errors surface here to maintainBookingFacility, whose own Catch collects them again.
            loGlobalEx.ThrowExceptionIfErrors()
            Return loCredentialRslt
        End Function

    End Class
End Namespace
