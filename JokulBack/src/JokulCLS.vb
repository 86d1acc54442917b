' Talks to a payment gateway's HTTP API and records each step in the database through stored
' procedures. JokulGeneratePaymentCode first creates a local payment request row, links it to the
' calling web app's own record, then posts a signed checkout request and stores the gateway's
' reply through ResponsePaymentRequestJokul. Outgoing requests and incoming notifications are
' signed with HMAC-SHA256 over newline-joined "Name:value" lines; for requests with a body, the
' lines include a Base64 SHA-256 digest of that body. JokulCheckStatus and JokulNotify both pass
' their result to NotifyPaymentRequestJokul, which flattens the notification into one procedure
' call. Every database method opens its own connection, gathers errors in an R_Exception, closes
' the connection in Finally and only then raises.
Imports R_Common
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Text
Imports R_BackEnd
Imports R_Web
Imports R_Web.API
''' <summary>
''' Holds no fields, so each method works only from its arguments and the database, and calls do not
''' depend on one another's order.
''' </summary>
Public Class JokulCLS

    ''' <summary>
    ''' Asks the gateway for the status of one payment by reference number and, when LUpdatePayment
    ''' is True, records the reply through NotifyPaymentRequestJokul. If the gateway answers with
    ''' error code data_not_found, an EXPIRED notification is built and recorded instead, under the
    ''' same LUpdatePayment condition. The original error is still raised afterwards, so callers see
    ''' an exception in that case too.
    ''' </summary>
    Public Function JokulCheckStatus(poParam As JokulStatusRequestParamDTO, poCredentialPar As DOKU_CREDENTIAL_DTO) As NotifyBodyDTO

        Dim loEx As New R_Exception
        Dim loResult As NotifyBodyDTO
        Dim laHeaders As List(Of R_NameValue)
        ' The reference number is appended straight onto this path, both in the signed
        ' Request-Target and in the request path, so any separator must already be part of the
        ' configured value.
        Dim lcClientPrivateAPI = poCredentialPar.CJOKUL_CHEKCSTATUS_PATH
        Dim lcRequestTimeStamp As String
        Dim lcRequestId As String
        Dim lcComponentSignature As String
        Dim lcTargetPath As String
        Dim lcSignature As String
        ' Created up front so that a reference number passed by the caller can be stored on it
        ' without a database lookup.
        Dim loPaymentRequest As New GET_PAYMENT_REQUEST_JOKUL_ResultDTO
        ' Starts as an empty instance so that, when the error text is not JSON, the check on its
        ' error member further down finds nothing and no EXPIRED record is written.
        Dim loJokulStatusError As New JokulStatusError

        Try
            ' An empty CREF_NO means "look it up". If GetPaymentRequestJokul finds no row it
            ' returns Nothing, reading CREF_NO below then throws, and the catch block handles that
            ' like any other failure.
            If (poParam.CREF_NO = "") Then
                loPaymentRequest = Me.GetPaymentRequestJokul(poParam.RequestId)
            Else
                loPaymentRequest.CREF_NO = poParam.CREF_NO
            End If
            ' T and Z are not .NET custom format specifiers, so they are copied literally and the
            ' value is UTC time to the second. The same string goes into the signature and the
            ' Request-Timestamp header, so both must come from this one variable.
            lcRequestTimeStamp = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
            lcRequestId = System.Guid.NewGuid().ToString()
            ' Four lines joined by LF with no trailing newline and no Digest line, because a GET
            ' carries no body. Request-Id is the caller's RequestId, the same value that is sent
            ' in the header.
            lcComponentSignature = "Client-Id:" + poCredentialPar.CCLIENT_ID + vbLf +
                                           "Request-Id:" + poParam.RequestId + vbLf +
                                           "Request-Timestamp:" + lcRequestTimeStamp & vbLf +
                                           "Request-Target:" & lcClientPrivateAPI & loPaymentRequest.CREF_NO

            ' Here the "HMACSHA256=" prefix is added when the header is built, whereas
            ' JokulGeneratePaymentCode adds it to the value itself.
            lcSignature = Me.getHMACSHA256Base64(lcComponentSignature, poCredentialPar.CCLIENT_SECRET_KEY)

            laHeaders = New List(Of R_NameValue)
            laHeaders.Add(New R_NameValue With {
                            .Name = "Client-Id",
                            .Value = poCredentialPar.CCLIENT_ID
                        })

            laHeaders.Add(New R_NameValue With {
                            .Name = "Request-Id",
                            .Value = poParam.RequestId
                        })

            laHeaders.Add(New R_NameValue With {
                            .Name = "Request-Timestamp",
                            .Value = lcRequestTimeStamp
                        })

            laHeaders.Add(New R_NameValue With {
                            .Name = "Signature",
                            .Value = "HMACSHA256=" & lcSignature
                        })

            ' Must stay identical to the Request-Target text signed above; only the base URL is
            ' left out of both.
            lcTargetPath = lcClientPrivateAPI & loPaymentRequest.CREF_NO

            ' The base URL and the path go in as separate arguments with an empty body.
            ' JokulGeneratePaymentCode instead joins them itself and passes an empty path.
            loResult = CommonUtility.R_APIRequestObject(Of NotifyBodyDTO)(poCredentialPar.CJOKUL_API_URL, lcTargetPath, CommonUtility.E_APIMethod.Get, laHeaders, "", False, Nothing)

            Logger.Log.Info("Response json Check Status")
            Logger.Log.Debug(JsonConvert.SerializeObject(loResult))
            Logger.Log.Info("CheckStatus Complete")

            Logger.Log.Info("CheckStatus Complete")

            ' Without this flag the status is only returned and logged, and nothing is written to
            ' the database.
            If (poParam.LUpdatePayment = True) Then

                Me.NotifyPaymentRequestJokul(poParam.CLOGIN_ID, loResult)

            End If

        Catch ex As Exception

            ' Storing the exception first makes it ErrorList(0) for the parsing below and ensures
            ' it is raised once the handling ends.
            loEx.Add(ex)

            ' The first recorded error's description holds the gateway's JSON error body when the
            ' gateway answered one. Any other error is raised below as it is.
            Try
                ' A description that is not valid JSON throws JsonException, which is swallowed
                ' here, leaving the empty instance from the declaration.
                loJokulStatusError = JsonConvert.DeserializeObject(Of JokulStatusError)(loEx.ErrorList(0).ErrDescp.ToString())
            Catch loJsonEx As JsonException
            End Try

            If (loJokulStatusError.error IsNot Nothing) Then
                ' Builds the smallest notification NotifyPaymentRequestJokul accepts:
                ' original_request_id is the caller's RequestId, status is EXPIRED, and acquirer
                ' and channel stay Nothing, so they are stored as empty strings.
                If (loJokulStatusError.error.code = "data_not_found") Then
                    Dim loNotif As New NotifyBodyDTO

                    Dim loTransaction As New transaction_NotifyBodyDTO
                    Dim loService As New item_NotifyBodyDTO

                    loNotif.transaction = loTransaction
                    loNotif.transaction.original_request_id = poParam.RequestId
                    loNotif.transaction.status = "EXPIRED"

                    loNotif.service = loService
                    ' The service object is set rather than left Nothing because
                    ' NotifyPaymentRequestJokul reads service.id without a null check. An empty id
                    ' matches none of its service branches, so all account and card fields are
                    ' stored empty.
                    loNotif.service.id = ""

                    If (poParam.LUpdatePayment = True) Then

                        Me.NotifyPaymentRequestJokul(poParam.CLOGIN_ID, loNotif)

                    End If

                End If

            End If

        End Try

        ' Logged here because the catch block above only records the error. Every failure,
        ' including the data_not_found path, reaches the throw on the next statement.
        If loEx.Haserror Then
            Logger.Log.Error(loEx)
        End If

        loEx.ThrowExceptionIfErrors()

        ' Reached only when nothing failed, so callers never get a partial result together with an
        ' error.
        Return loResult

    End Function

    ''' <summary>
    ''' Step order matters: the database row is created first because its CREQUEST_ID becomes the
    ''' gateway Request-Id, the callback query value and the customer id. The app record is linked
    ''' next, then the body is built, serialized once, digested, signed and posted. Finally the
    ''' reply is stored together with the timestamp and signature that were sent.
    ''' </summary>
    Public Function JokulGeneratePaymentCode(poParam As PaymentDTO, poCredentialPar As DOKU_CREDENTIAL_DTO) As JOKUL_PAYMENT_RESULT_DTO

        Dim loEx As New R_Exception
        Dim loFinalParam As New JOKUL_PAYMENT_PARAM_DTO
        Dim loFinalResult As JOKUL_PAYMENT_RESULT_DTO

        Dim laHeaders As List(Of R_NameValue)

        Dim lcRequestTimeStamp As String
        Dim lcRequestId As String
        Dim lcComponentSignature As String
        Dim lcTargetPath As String
        Dim lcSignature As String

        Dim loPaymentRequest As New PaymentResultDTO
        Dim laLineItems As List(Of Line_itemsPaymentDTO)
        Dim loLineItems As Line_itemsPaymentDTO
        Dim lcJson As String
        Dim ShaResult As String

        Try
            ' A missing row adds error 999999 but does not leave the Try. Reading CREQUEST_ID from
            ' Nothing further on then throws into the catch, so the call ends in an exception
            ' either way.
            loPaymentRequest = Me.CreatePaymentRequestJokul(poParam)
            If (loPaymentRequest Is Nothing) Then
                loEx.Add("999999", "Create Transaction Jokul Failed")
            End If
            ' CWEB_APP is compared exactly against four distinct constants, so at most one link
            ' step runs. Any other value links nothing, but the gateway request is still made.
            If (poParam.CWEB_APP = "DIGITAL_POST") Then
                Me.UpdatePaymentPurchacePaymentRequest(poParam.CREF_CO_ID, poParam.CLOGIN_ID, poParam.CREF_NO, loPaymentRequest.CREQUEST_ID)
            End If
            ' Unlike the other branches, this one passes neither the company nor the new request
            ' id, only the login and the reference number.
            If (poParam.CWEB_APP = "BOOKING_FACILITY") Then
                Me.UpdatePaymentFacilityRequest(poParam.CLOGIN_ID, poParam.CREF_NO)
            End If
            If (poParam.CWEB_APP = "DR_WEB_RESERVATION") Then
                Dim loParam As New DR_WEB_RESERVATION_DTO
                loParam.CCOMPANY_ID = poParam.CREF_CO_ID
                loParam.CUSER_ID = poParam.CLOGIN_ID
                loParam.CDRIVING_RANGE_CODE = poParam.CDRIVING_RANGE_CODE
                loParam.CAGENT_CODE = poParam.CAGENT_CODE
                loParam.CONLINE_BOOKING_CODE = poParam.CREF_NO
                loParam.CPAYMENT_REQUEST_ID = loPaymentRequest.CREQUEST_ID
                Me.DR_Update_Web_Rsv_Payment_Request(loParam)
            End If
            ' For an extension, the caller's CREF_NO is passed as VAR_NEW_ID.
            If (poParam.CWEB_APP = "DR_EXTEND_RESERVATION") Then
                Dim loParam As New UPDATE_EXTEND_PAYMENT_DTO
                loParam.CCOMPANY_ID = poParam.CREF_CO_ID
                loParam.CDRIVING_RANGE_CODE = poParam.CDRIVING_RANGE_CODE
                loParam.VAR_NEW_ID = poParam.CREF_NO
                loParam.CPAYMENT_REQUEST_ID = loPaymentRequest.CREQUEST_ID
                Me.DR_Update_Extend_Rsv_Payment_Request(loParam)
            End If

            lcRequestTimeStamp = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
            ' Uses the database id rather than a fresh GUID, so the gateway request and the local
            ' row share one identifier. JokulCheckStatus later writes that identifier back as
            ' original_request_id.
            lcRequestId = loPaymentRequest.CREQUEST_ID

            laLineItems = New List(Of Line_itemsPaymentDTO)


            ' A single line item at quantity 1 carries the full IAMOUNT, so the line total always
            ' equals order.amount. The item name is fixed text.
            loLineItems = New Line_itemsPaymentDTO
            loLineItems.name = "DOKU Plate"
            loLineItems.price = poParam.IAMOUNT
            loLineItems.quantity = 1

            laLineItems.Add(loLineItems)

            loFinalParam = New JOKUL_PAYMENT_PARAM_DTO
            loFinalParam.order = New OrderPaymentDTO
            loFinalParam.order.amount = poParam.IAMOUNT
            loFinalParam.order.invoice_number = poParam.CREF_NO
            loFinalParam.order.currency = "IDR"

            ' Built as domain, path, "/?RequestId=", id. With CSUCCESS_PATH "/ok" and request id
            ' "R1", the part after the domain is "/ok/?RequestId=R1"; the failure URL follows the
            ' same pattern with CFAILED_PATH.
            loFinalParam.order.callback_url = poCredentialPar.CBASH_URL_DOMAIN & poCredentialPar.CSUCCESS_PATH & "/?RequestId=" & lcRequestId
            loFinalParam.order.failed_url = poCredentialPar.CBASH_URL_DOMAIN & poCredentialPar.CFAILED_PATH & "/?RequestId=" & lcRequestId
            loFinalParam.order.auto_redirect = False
            loFinalParam.order.line_items = laLineItems


            loFinalParam.payment = New Payment_PaymentDTO
            ' Passed through unchanged from the credential settings, so its unit and format are
            ' whatever the configuration holds.
            loFinalParam.payment.payment_due_date = poCredentialPar.CEXPIRED_TIME

            loFinalParam.customer = New CustomerPaymentDTO
            ' With request id "R1" this gives "CUST-R1", so every checkout gets its own customer
            ' id.
            loFinalParam.customer.id = "CUST-" & lcRequestId
            loFinalParam.customer.name = poParam.CCUSTOMERNAME
            loFinalParam.customer.email = poParam.CEMAIL
            loFinalParam.customer.phone = poParam.CPHONE
            loFinalParam.customer.address = poParam.CADDRESS
            loFinalParam.customer.country = poParam.CCOUNTRY

            ' The body is serialized exactly once. This same string is digested and posted, and
            ' any change between the two would make the Digest line describe a different body.
            lcJson = JsonConvert.SerializeObject(loFinalParam)
            Logger.Log.Info("request payment")
            Logger.Log.Debug(lcJson)


            ' The digest is taken over the UTF-8 bytes of the body, while the HMAC below encodes
            ' its key and message as ASCII.
            ShaResult = Me.getSHA256Base64(lcJson)

            ' Five LF-joined lines. Request-Target holds only the payment path without the base
            ' URL, and Digest comes last.
            lcComponentSignature = "Client-Id:" + poCredentialPar.CCLIENT_ID + vbLf +
                                           "Request-Id:" + lcRequestId + vbLf +
                                           "Request-Timestamp:" + lcRequestTimeStamp & vbLf +
                                           "Request-Target:" & poCredentialPar.CJOKUL_PAYMENT_PATH + vbLf +
                                           "Digest:" & ShaResult

            ' The prefix is part of the stored value, so the header, poParam and the database all
            ' receive "HMACSHA256=" followed by the Base64 MAC.
            lcSignature = "HMACSHA256=" + Me.getHMACSHA256Base64(lcComponentSignature, poCredentialPar.CCLIENT_SECRET_KEY)

            laHeaders = New List(Of R_NameValue)
            laHeaders.Add(New R_NameValue With {
                            .Name = "Client-Id",
                            .Value = poCredentialPar.CCLIENT_ID
                        })

            laHeaders.Add(New R_NameValue With {
                            .Name = "Request-Id",
                            .Value = lcRequestId
                        })

            laHeaders.Add(New R_NameValue With {
                            .Name = "Request-Timestamp",
                            .Value = lcRequestTimeStamp
                        })

            laHeaders.Add(New R_NameValue With {
                            .Name = "Signature",
                            .Value = lcSignature
                        })

            ' The full URL is joined here, which is why the request call below gets an empty path
            ' argument.
            lcTargetPath = poCredentialPar.CJOKUL_API_URL & poCredentialPar.CJOKUL_PAYMENT_PATH

            Logger.Log.Info("loHeadersTRING")
            Logger.Log.Debug(JsonConvert.SerializeObject(laHeaders))

            ' Written back into the caller's object, so the caller can see exactly which timestamp
            ' and signature were sent.
            poParam.CREQUEST_TIMESTAMP = lcRequestTimeStamp
            poParam.CREQUEST_SIGNATURE = lcSignature

            ' Posts lcJson as the body, the same string the Digest line was computed from.
            loFinalResult = CommonUtility.R_APIRequestObject(Of JOKUL_PAYMENT_RESULT_DTO)(lcTargetPath, "", CommonUtility.E_APIMethod.Post, laHeaders, lcJson, False, Nothing)


            Logger.Log.Info("result request payment")
            Logger.Log.Debug(JsonConvert.SerializeObject(loFinalResult))

            'Update Response Create Payment Code Jokul
            Me.ResponsePaymentRequestJokul(poParam.CLOGIN_ID, lcRequestTimeStamp, lcSignature, loFinalResult)

        Catch ex As Exception
            ' Every gathered error is logged at debug level, including the 999999 error added when
            ' no row was created, before they are all raised together.
            Logger.Log.Info("errror checkout jokul")
            loEx.Add(ex)
            For Each loErr As R_Error In loEx.ErrorList
                Logger.Log.Debug(loErr.ErrDescp.ToString())
            Next

        End Try

        loEx.ThrowExceptionIfErrors()

        Return loFinalResult
    End Function

    ''' <summary>
    ''' Inserts a local payment request and returns the first row of the procedure's result, or
    ''' Nothing when it returns no rows. Text values are quoted, with single quotes doubled by
    ''' SqlText; IAMOUNT goes in unquoted as a numeric argument.
    ''' </summary>
    Public Function CreatePaymentRequestJokul(loParam As PaymentDTO) As PaymentResultDTO
        Dim loResult As PaymentResultDTO
        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        ' The connection is opened before the Try, so a failure to connect propagates at once
        ' instead of being gathered into loEx, and the Finally block does not run for it.
        loConn = loDb.GetConnection("")
        Try
            Logger.Log.Info("CreatePaymentRequestJokul")
            With loParam
                lcQuery = String.Format("exec RSP_PG_CREATE_PAYMENT_REQUEST_JOKUL " &
                    " '{0}','{1}','{2}','{3}',{4}",
                     SqlText(.CLOGIN_ID), SqlText(.CREQUEST_TYPE), SqlText(.CREF_NO), SqlText(.CCURRENCY_CODE), .IAMOUNT)

                Logger.Log.Debug(lcQuery)

            End With
            loResult = loDb.SqlExecObjectQuery(Of PaymentResultDTO)(lcQuery, loConn, False).FirstOrDefault
        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(ex.Message)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()

        Logger.Log.Info("CreatePaymentRequestJokul finish")

        Return loResult
    End Function
    ''' <summary>
    ''' Stores the gateway's checkout reply. Each field defaults to an empty string, so a missing
    ''' response, headers, payment or order part still produces a call with nine arguments.
    ''' payment.token_id is passed sixth, after the payment URL. The timestamp and signature are the
    ''' values that were sent with the request.
    ''' </summary>
    Public Sub ResponsePaymentRequestJokul(CLOGIN_ID As String, CREQUEST_TIMESTAMP As String, CREQUEST_SIGNATURE As String, poParam As JOKUL_PAYMENT_RESULT_DTO)

        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim CREQUEST_ID As String = ""
        Dim CEXPIRED_DATE As String = ""
        Dim CPAYMENT_UUID As String = ""
        Dim CEXPIRED_TOKEN As String = ""
        Dim CPAYMENT_URL As String = ""
        Dim CSESSION_ID As String = ""

        Try

            ' A Nothing poParam throws on the first member access. The catch below logs and
            ' gathers it, and the Finally block skips the connection, which is still Nothing.
            With poParam
                If .response IsNot Nothing Then
                    If .response.headers IsNot Nothing Then
                        If .response.headers.request_id IsNot Nothing Then
                            CREQUEST_ID = .response.headers.request_id
                        End If
                    End If

                    If .response.payment IsNot Nothing Then
                        If .response.payment.expired_date IsNot Nothing Then
                            CEXPIRED_DATE = .response.payment.expired_date
                        End If

                    End If

                    If .response.uuid IsNot Nothing Then
                        CPAYMENT_UUID = .response.uuid
                    End If

                    If .response.payment IsNot Nothing Then
                        If .response.payment.url IsNot Nothing Then
                            CPAYMENT_URL = .response.payment.url
                        End If
                    End If

                    If .response.payment IsNot Nothing Then
                        If .response.payment.token_id IsNot Nothing Then
                            CEXPIRED_TOKEN = .response.payment.token_id
                        End If
                    End If

                    If .response.order IsNot Nothing Then
                        If .response.order.session_id IsNot Nothing Then
                            CSESSION_ID = .response.order.session_id
                        End If
                    End If
                End If

                ' Opened only after every field has been read, inside the Try, so a connection
                ' failure is gathered and logged like other errors.
                loConn = loDb.GetConnection("")

                lcQuery = String.Format("exec RSP_PG_RESPOND_PAYMENT_REQUEST_JOKUL " &
                    " '{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}'",
                     SqlText(CLOGIN_ID), SqlText(CREQUEST_ID), SqlText(CEXPIRED_DATE), SqlText(CPAYMENT_UUID), SqlText(CPAYMENT_URL), SqlText(CEXPIRED_TOKEN), SqlText(CSESSION_ID), SqlText(CREQUEST_TIMESTAMP), SqlText(CREQUEST_SIGNATURE))
                Logger.Log.Debug(lcQuery)

                ' Execution errors are gathered here without logging, so only the outer catch's
                ' errors appear in the log; both kinds are raised at the end.
                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

            End With

        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(loEx)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()

    End Sub

    ''' <summary>
    ''' Flattens one notification into a thirteen-argument procedure call, using an empty string for
    ''' every absent value. service.id decides which payment details are filled. VIRTUAL_ACCOUNT
    ''' puts the account number in the sixth argument. CREDIT_CARD puts the masked card number in
    ''' the ninth and adds the token, response code, approval code and message. DIRECT_DEBIT fills
    ''' only the ninth.
    ''' </summary>
    Public Sub NotifyPaymentRequestJokul(CLOGIN_ID As String, poParam As NotifyBodyDTO)

        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loResultNotif As UPDATE_NOTIFY_RESULTDTO
        Dim loConn As Common.DbConnection
        Dim loPaymentRequest As New GET_PAYMENT_REQUEST_JOKUL_ResultDTO

        Try
            Dim lnNowInt As Int64
            Dim lnNow As DateTime = DateTime.Now
            lnNowInt = Convert.ToInt64(lnNow.ToString("yyyyMMddHHmmss"))

            With poParam
                loConn = loDb.GetConnection("")

                Dim lcAccountOrCardNo As String = ""
                Dim lcCardNo As String = ""
                Dim lcCardToken As String = ""
                Dim lcResponseCode As String = ""
                Dim lcApprovalCode As String = ""
                Dim lcResponseMessage As String = ""
                Dim lcOriginalRequestId As String = ""
                Dim lcServiceId As String = ""
                Dim lcAcquirerId As String = ""
                Dim lcChannelCode As String = ""
                Dim lcStatus As String = ""
                Dim lcDate As String = ""

                If .transaction IsNot Nothing Then
                    If .transaction.original_request_id IsNot Nothing Then
                        lcOriginalRequestId = .transaction.original_request_id
                    End If
                End If

                If .service IsNot Nothing Then
                    If .service.id IsNot Nothing Then
                        lcServiceId = .service.id
                    End If
                End If

                If .acquirer IsNot Nothing Then
                    If .acquirer.id IsNot Nothing Then
                        lcAcquirerId = .acquirer.id
                    End If
                End If

                If .channel IsNot Nothing Then
                    If .channel.id IsNot Nothing Then
                        lcChannelCode = .channel.id
                    End If
                End If

                If .transaction IsNot Nothing Then
                    If .transaction.status IsNot Nothing Then
                        lcStatus = .transaction.status
                    End If
                End If


                If .transaction IsNot Nothing Then
                    If .transaction.date IsNot Nothing Then
                        lcDate = .transaction.date
                    End If
                End If

                ' Precondition: poParam.service must not be Nothing, because service.id is read
                ' here without the check used earlier in this method.
                If poParam.service.id = "VIRTUAL_ACCOUNT" Then
                    ' These one-line assignments do not check the inner value for Nothing, but
                    ' SqlText turns Nothing into an empty string in the query.
                    If poParam.virtual_account_info IsNot Nothing Then lcAccountOrCardNo = poParam.virtual_account_info.virtual_account_number
                ElseIf poParam.service.id = "CREDIT_CARD" Then
                    If poParam.card_payment IsNot Nothing Then lcCardNo = poParam.card_payment.masked_card_number

                    If poParam.card IsNot Nothing Then
                        If poParam.card.token IsNot Nothing Then
                            lcCardToken = poParam.card.token
                        End If
                    End If

                    If poParam.card_payment IsNot Nothing Then
                        If poParam.card_payment.response_code IsNot Nothing Then
                            lcResponseCode = poParam.card_payment.response_code
                        End If
                    End If

                    If poParam.card_payment IsNot Nothing Then
                        If poParam.card_payment.approval_code IsNot Nothing Then
                            lcApprovalCode = poParam.card_payment.approval_code
                        End If
                    End If

                    If poParam.card_payment IsNot Nothing Then
                        If poParam.card_payment.response_message IsNot Nothing Then
                            lcResponseMessage = poParam.card_payment.response_message
                        End If
                    End If
                ElseIf poParam.service.id = "DIRECT_DEBIT" Then
                    If poParam.card_payment IsNot Nothing Then lcCardNo = poParam.card_payment.masked_card_number
                End If

                lcQuery = String.Format("exec RSP_PG_NOTIFY_PAYMENT_REQUEST_JOKUL " &
                    " '{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}','{9}','{10}','{11}','{12}'",
                     SqlText(CLOGIN_ID), SqlText(lcOriginalRequestId), SqlText(lcServiceId), SqlText(lcAcquirerId), SqlText(lcChannelCode), SqlText(lcAccountOrCardNo), SqlText(lcStatus), SqlText(lcDate), SqlText(lcCardNo), SqlText(lcCardToken), SqlText(lcResponseCode), SqlText(lcApprovalCode), SqlText(lcResponseMessage))
                Logger.Log.Debug(lcQuery)

                Try

                    ' The procedure reports its outcome as a row. Only ERROR_0000 counts as
                    ' success. Any other code is logged as an error but not raised, so the caller
                    ' sees no exception, and when no row comes back nothing is logged.
                    loResultNotif = loDb.SqlExecObjectQuery(Of UPDATE_NOTIFY_RESULTDTO)(lcQuery, loConn, False).FirstOrDefault
                    If (loResultNotif IsNot Nothing) Then
                        If (loResultNotif.CERROR_CODE = "ERROR_0000") Then
                            Logger.Log.Info("Success Update NOTIFY " & loResultNotif.CERROR_CODE)
                        Else
                            Logger.Log.Error("Error Update NOTIFY " & loResultNotif.CERROR_CODE)
                        End If
                    End If
                Catch ex As Exception

                    loEx.Add(ex)
                End Try

            End With

        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(loEx)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Returns the stored CREF_NO for a request id within one company, or Nothing when no row
    ''' matches. The connection is opened before the Try, so a connection failure propagates without
    ''' being gathered.
    ''' </summary>
    Public Function GetRefno(loParam As JokulStatusRequestParamDTO) As REFNO_DTO
        Dim loResult As REFNO_DTO
        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        loConn = loDb.GetConnection("")
        Try
            Logger.Log.Info("GetRefno")
            With loParam
                lcQuery = String.Format(" select CREF_NO from PGT_PAYMENT_REQUEST_JOKUL where CREQUEST_ID='{0}' and CREF_CO_ID='{1}'", SqlText(.RequestId), SqlText(.CREF_CO_ID))
            End With

            loResult = loDb.SqlExecObjectQuery(Of REFNO_DTO)(lcQuery, loConn, False).FirstOrDefault
            Logger.Log.Debug("Execute Query : " & lcQuery)
        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(ex.Message)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()

        Logger.Log.Info("GetRefno finish")

        Return loResult
    End Function
    ''' <summary>
    ''' Loads the stored request for a request id. JokulCheckStatus uses it to find the reference
    ''' number when the caller passed none. Returns Nothing when no row comes back.
    ''' </summary>
    Public Function GetPaymentRequestJokul(RequestId As String) As GET_PAYMENT_REQUEST_JOKUL_ResultDTO
        Dim loResult As GET_PAYMENT_REQUEST_JOKUL_ResultDTO
        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        loConn = loDb.GetConnection("")
        Try
            Logger.Log.Info("GetRefno")

            lcQuery = String.Format(" exec RSP_PG_GET_PAYMENT_REQUEST_JOKUL '{0}'", SqlText(RequestId))


            Logger.Log.Debug("Execute Query : " & lcQuery)

            loResult = loDb.SqlExecObjectQuery(Of GET_PAYMENT_REQUEST_JOKUL_ResultDTO)(lcQuery, loConn, False).FirstOrDefault


        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(ex.Message)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()

        Logger.Log.Info("GetPaymentRequestJokul finish")

        Return loResult
    End Function

    ''' <summary>
    ''' Checks the notification signature and records the payment only if it matches. Errors are
    ''' logged and raised, and the function has no declared return type, so it returns Nothing.
    ''' </summary>
    Public Function JokulNotify(CLOGIN_ID As String, poParam As NotifyBodyDTO, poHeader As NotifyHeaderDTO, pcBody As String, poCredentialPar As DOKU_CREDENTIAL_DTO)

        Dim loEx As New R_Exception

        Dim lcComponentSignature As String
        Dim lcSignature As String
        Dim ShaResult As String

        Try
            Logger.Log.Info("NotifyHeaderDTO")
            Logger.Log.Debug(JsonConvert.SerializeObject(poHeader))
            Logger.Log.Info("NotifyBodyDTO")
            Logger.Log.Debug(JsonConvert.SerializeObject(poParam))
            Logger.Log.Info("dataJason")
            Logger.Log.Debug(pcBody)

            ' Digests the raw body text rather than re-serializing poParam, because re-serializing
            ' could change property order, spacing or escaping, and the digest would no longer
            ' match what was signed.
            ShaResult = Me.getSHA256Base64(pcBody)

            ' Same five-line layout as the outgoing payment request, but every value, including
            ' Request-Target, comes from the received headers rather than from configuration.
            lcComponentSignature = "Client-Id:" + poHeader.Client_Id + vbLf +
                                           "Request-Id:" + poHeader.Request_Id + vbLf +
                                           "Request-Timestamp:" + poHeader.Request_Timestamp & vbLf +
                                           "Request-Target:" & poHeader.NotifyPath & vbLf +
                                           "Digest:" & ShaResult

            lcSignature = "HMACSHA256=" + Me.getHMACSHA256Base64(lcComponentSignature, poCredentialPar.CCLIENT_SECRET_KEY)

            Logger.Log.Info("lcSignature my generate")
            Logger.Log.Info(lcSignature)


            ' Exact, case-sensitive comparison including the prefix. On a mismatch nothing is
            ' recorded and no error is raised; the only trace is the log line above.
            If (lcSignature = poHeader.Signature) Then
                Logger.Log.Info("validate signature valid")
                Me.NotifyPaymentRequestJokul(CLOGIN_ID, poParam)
            End If

        Catch ex As Exception
            Logger.Log.Info("errror Notify jokul")
            loEx.Add(ex)
            For Each loErr As R_Error In loEx.ErrorList
                Logger.Log.Debug(loErr.ErrDescp.ToString())
            Next

        End Try
        loEx.ThrowExceptionIfErrors()

    End Function

    ''' <summary>
    ''' Links a DIGITAL_POST purchase to the new gateway request id. The connection is opened inside
    ''' the Try, so connection and execution failures are both gathered and raised after cleanup.
    ''' </summary>
    Public Sub UpdatePaymentPurchacePaymentRequest(CREF_CO_ID As String, CLOGIN_ID As String, CREF_NO As String, VAR_REQUEST_ID As String)

        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection


        Try

            loConn = loDb.GetConnection("")

            lcQuery = String.Format("exec RSP_DP_UPDATE_PURCHASE_PAYMENT_REQUEST " &
                " '{0}','{1}','{2}','{3}'", SqlText(CREF_CO_ID), SqlText(CLOGIN_ID), SqlText(CREF_NO), SqlText(VAR_REQUEST_ID))
            Logger.Log.Debug(lcQuery)

            Try
                loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
            Catch ex As Exception
                loEx.Add(ex)
            End Try


        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(loEx)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Marks a BOOKING_FACILITY reference as having a payment request. Only the login and reference
    ''' number identify the record.
    ''' </summary>
    Public Sub UpdatePaymentFacilityRequest(CLOGIN_ID As String, CREF_NO As String)

        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection


        Try

            loConn = loDb.GetConnection("")

            lcQuery = String.Format("exec RSP_BF_UPDATE_PAYMENT_FACILITY_REQUEST " &
                " '{0}','{1}'", SqlText(CLOGIN_ID), SqlText(CREF_NO))
            Logger.Log.Debug(lcQuery)

            Try
                loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
            Catch ex As Exception
                loEx.Add(ex)
            End Try


        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(loEx)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Reads the gateway settings row for one property, or returns Nothing when none exists. The
    ''' connection is opened before the Try, so a connection failure is raised directly.
    ''' </summary>
    Public Function GetPropertyConfigJokul(poParam As CONFIG_JOKUL_DTO) As CONFIG_JOKUL_ResultDTO
        Dim loResult As CONFIG_JOKUL_ResultDTO
        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        loConn = loDb.GetConnection("")
        Try
            Logger.Log.Info("GetPropertyConfigJokul")
            lcQuery = String.Format(" exec RSP_BF_GET_PROPERTY_CONFIG_JOKUL '{0}'", SqlText(poParam.CPROPERTY_ID))

            Logger.Log.Debug("Execute Query : " & lcQuery)

            loResult = loDb.SqlExecObjectQuery(Of CONFIG_JOKUL_ResultDTO)(lcQuery, loConn, False).FirstOrDefault
        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(ex.Message)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()

        Logger.Log.Info("GetPropertyConfigJokul finish")

        Return loResult
    End Function

    ''' <summary>
    ''' Links a driving range web reservation, identified by company, user, range, agent and online
    ''' booking code, to the new payment request id.
    ''' </summary>
    Public Sub DR_Update_Web_Rsv_Payment_Request(poParam As DR_WEB_RESERVATION_DTO)

        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection


        Try

            loConn = loDb.GetConnection("")

            With poParam
                lcQuery = String.Format("exec RSP_DR_UPDATE_WEB_RSV_PAYMENT_REQUEST " &
                " '{0}','{1}','{2}','{3}','{4}','{5}'", SqlText(.CCOMPANY_ID), SqlText(.CUSER_ID), SqlText(.CDRIVING_RANGE_CODE), SqlText(.CAGENT_CODE), SqlText(.CONLINE_BOOKING_CODE), SqlText(.CPAYMENT_REQUEST_ID))
                Logger.Log.Debug(lcQuery)

            End With

            Try
                loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
            Catch ex As Exception
                loEx.Add(ex)
            End Try


        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(loEx)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Links a reservation extension, identified by company, range and new id, to the new payment
    ''' request id.
    ''' </summary>
    Public Sub DR_Update_Extend_Rsv_Payment_Request(poParam As UPDATE_EXTEND_PAYMENT_DTO)

        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection


        Try

            loConn = loDb.GetConnection("")

            With poParam
                lcQuery = String.Format("exec RSP_DR_UPDATE_EXTEND_RSV_PAYMENT_REQUEST  " &
                " '{0}','{1}','{2}','{3}'", SqlText(.CCOMPANY_ID), SqlText(.CDRIVING_RANGE_CODE), SqlText(.VAR_NEW_ID), SqlText(.CPAYMENT_REQUEST_ID))
                Logger.Log.Debug(lcQuery)

            End With

            Try
                loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
            Catch ex As Exception
                loEx.Add(ex)
            End Try


        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(loEx)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' The key and the message are both encoded as ASCII, so any non-ASCII character becomes "?"
    ''' before hashing. The 32-byte MAC always comes out as 44 Base64 characters ending in one "=".
    ''' </summary>
    Public Function getHMACSHA256Base64(strToHash As String, pcClientSecret As String) As String
        Dim macResult As String = ""

        Dim loEncoding As New ASCIIEncoding
        Dim keyByte As Byte() = loEncoding.GetBytes(pcClientSecret)
        Dim messageBytes() As Byte
        Dim hashValue As Byte()

        messageBytes = loEncoding.GetBytes(strToHash)
        Using loHmac As New HMACSHA256(keyByte)
            hashValue = loHmac.ComputeHash(messageBytes)
            macResult = Convert.ToBase64String(hashValue)
        End Using

        Return macResult
    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes of the text. As with the HMAC, the 32-byte result is always 44 Base64
    ''' characters.
    ''' </summary>
    Public Function getSHA256Base64(strToHash As String) As String
        Dim sha As New SHA256CryptoServiceProvider()
        Dim Conv() As Byte = System.Text.Encoding.UTF8.GetBytes(strToHash)
        Conv = sha.ComputeHash(Conv)

        Return Convert.ToBase64String(Conv)
    End Function

    ''' <summary>
    ''' Looks up a public instance property by exact, case-sensitive name. poObject must not be
    ''' Nothing.
    ''' </summary>
    Public Function checkField(poObject As Object, fieldName As String) As Boolean
        ' Type.GetProperty with only a name throws AmbiguousMatchException when more than one
        ' property has that name, for example overloaded indexers.
        Return poObject.GetType().GetProperty(fieldName) IsNot Nothing
    End Function

    ''' <summary>
    ''' Makes a value fit inside a single-quoted SQL literal: Nothing becomes an empty string, and
    ''' every single quote is doubled, so "it's" becomes "it''s". The caller supplies the
    ''' surrounding quotes.
    ''' </summary>
    Private Shared Function SqlText(poValue As Object) As String
        If poValue Is Nothing Then
            Return ""
        End If
        Return poValue.ToString().Replace("'", "''")
    End Function

End Class
