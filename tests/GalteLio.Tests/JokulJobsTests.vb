Imports System.Collections.Specialized
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports JokulBack

''' <summary>Issue 7: the gateway's payment jobs, the payment e-mails and the e-mail sender.</summary>
Public Class JokulJobsTests
    Implements IDisposable

    ''' <summary>
    ''' The client secret the config row hands to the gateway code. Sign uses it by default, so a
    ''' signature computed here matches the server's.
    ''' </summary>
    Private Const SECRET As String = "jokul-secret"
    Private ReadOnly loApp As New TestApp()
    Private ReadOnly loExt As New ExternalStandIn()

    Public Sub New()
        loApp.Exec("CREATE TABLE RSP_BF_GET_PROPERTY_CONFIG_JOKUL AS SELECT 'MCH-1' CCLIENT_ID, '" & SECRET & "' CCLIENT_SECRET_KEY, '" & loExt.BaseUrl &
                   "' CJOKUL_API_URL, '/checkout/v1/payment' CJOKUL_PAYMENT_PATH, '/orders/v1/status/' CJOKUL_CHECKSTATUS_PATH, 'http://shop' CBASH_URL_DOMAIN," &
                   " '/ok' CSUCCESS_PATH, '/fail' CFAILED_PATH, '60' CEXPIRED_TIME, 'IDR' CCURRENCY_CODE, 'Street 1' CADDRESS, 'ID' CCOUNTRY, 'en' CLANGUAGE_ID")
        ' The booking behind a payment. The payment-received mail takes its booking number, name
        ' and recipient from this row, and the notify call takes its tenant id from it.
        loApp.Exec("CREATE TABLE RSP_BF_GET_BOOKING_INFO_JOKUL AS SELECT 'P1' CPROPERTY_ID, 'TENANT1' CTENANT_ID, 'BK-7' CREF_NO, 'Ann Lee' CCUSTOMER_NAME, 'ann@example.com' CBOOKING_EMAIL_ADDRESS")
        ' The stored payment request REQ-1 of type BOOKING_FACILITY, which links to invoice INV-1.
        loApp.Exec("CREATE TABLE RSP_PG_GET_PAYMENT_REQUEST_JOKUL AS SELECT 'REQ-1' CREQUEST_ID, 'BOOKING_FACILITY' CREQUEST_TYPE, 'INV-1' CREF_NO")
    End Sub

    ''' <summary>
    ''' Every logged call of one procedure, oldest first by IID. Each call's CARGS is parsed as a
    ''' JSON array of its arguments.
    ''' </summary>
    Private Function Calls(pcProc As String) As List(Of JArray)
        Return loApp.Exec("SELECT CARGS FROM R_SP_LOG WHERE CPROC_NAME = '" & pcProc & "' ORDER BY IID").Rows.Cast(Of DataRow)().Select(Function(r) JArray.Parse(r(0).ToString())).ToList()
    End Function

    ''' <summary>What the stand-in received, with its date-like texts kept as text.</summary>
    Private Function Requests() As List(Of JObject)
        ' DateParseHandling.None keeps date-like strings such as Request-Timestamp exactly as
        ' sent. Parsing them as dates would reformat them, and a signature rebuilt from them would
        ' no longer match.
        Return File.ReadAllLines(Path.Combine(loExt.DataDir, "requests.jsonl")).Select(Function(l) JsonConvert.DeserializeObject(Of JObject)(l, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})).ToList()
    End Function

    Private Function Mails() As List(Of JObject)
        ' Only requests to the mail-send path count as mails. Their bodies are parsed from the
        ' stored string.
        Return Requests().Where(Function(r) r("path").ToString() = "/v3/mail/send").Select(Function(r) JObject.Parse(r("body").ToString())).ToList()
    End Function

    ''' <summary>A mail's recipients (SendGrid's helper gives each one a personalization).</summary>
    Private Shared Function Recipients(poMail As JObject) As String()
        ' Flattens the "to" lists of all personalizations, so a mail with one personalization per
        ' recipient yields every address in order.
        Return poMail("personalizations").SelectMany(Function(p) p("to")).Select(Function(t) t("email").ToString()).ToArray()
    End Function

    Private Function Outbox() As DataTable
        Return loApp.Exec("SELECT * FROM GST_EMAIL_OUTBOX")
    End Function

    Private Shared Function Sign(pcLines As String, Optional pcKey As String = SECRET) As String
        ' Builds the header value as "HMACSHA256=" plus the Base64 HMAC-SHA256 of the signed
        ' lines, with both the key and the text encoded as ASCII.
        Return "HMACSHA256=" & Convert.ToBase64String(New HMACSHA256(Encoding.ASCII.GetBytes(pcKey)).ComputeHash(Encoding.ASCII.GetBytes(pcLines)))
    End Function

    Private Shared Function Digest(pcBody As String) As String
        ' The body digest: Base64 of the SHA-256 of the body's UTF-8 bytes.
        Return Convert.ToBase64String(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(pcBody)))
    End Function

    Private Shared Function Header(poRequest As JObject, pcName As String) As String
        Return poRequest("headers")(pcName).ToString()
    End Function

    ''' <summary>
    ''' CWEB_APP chooses the link step. BOOKING_FACILITY expects the booking update with user and
    ''' invoice. DIGITAL_POST expects the purchase update with property, user, invoice and request
    ''' id.
    ''' </summary>
    <Theory>
    <InlineData("BOOKING_FACILITY", "RSP_BF_UPDATE_PAYMENT_FACILITY_REQUEST", "[""U1"",""INV-1""]")>
    <InlineData("DIGITAL_POST", "RSP_DP_UPDATE_PURCHASE_PAYMENT_REQUEST", "[""P1"",""U1"",""INV-1"",""REQ-1""]")>
    Public Sub GeneratePaymentCode_signs_posts_stores_and_returns_the_checkout(pcWebApp As String, pcLinkProc As String, pcLinkArgs As String)
        loApp.Exec("CREATE TABLE RSP_PG_CREATE_PAYMENT_REQUEST_JOKUL AS SELECT 'REQ-1' CREQUEST_ID")
        Dim loRtn = loApp.PostJson("api/JokulCheckout/JokulGeneratePaymentCode", New With {.CLOGIN_ID = "U1", .CREQUEST_TYPE = "BOOKING_FACILITY", .CREF_CO_ID = "P1",
            .CREF_NO = "INV-1", .CCURRENCY_CODE = "IDR", .IAMOUNT = 150000, .CWEB_APP = pcWebApp, .CCUSTOMERNAME = "Ann Lee", .CEMAIL = "ann@example.com"})
        ' The checkout URL sits under response.payment.url in the answer.
        Dim lcUrl = loRtn("response")("payment")("url").ToString()
        Assert.StartsWith(loExt.BaseUrl & "/checkout/", lcUrl)

        Assert.Equal("[""P1""]", Calls("RSP_BF_GET_PROPERTY_CONFIG_JOKUL").Single().ToString(Formatting.None))
        ' The amount is logged as the number 150000, while the other arguments are strings.
        Assert.Equal("[""U1"",""BOOKING_FACILITY"",""INV-1"",""IDR"",150000]", Calls("RSP_PG_CREATE_PAYMENT_REQUEST_JOKUL").Single().ToString(Formatting.None))
        Assert.Equal(pcLinkArgs, Calls(pcLinkProc).Single().ToString(Formatting.None))
        Dim laStored = Calls("RSP_PG_RESPOND_PAYMENT_REQUEST_JOKUL").Single()
        ' The stored response puts the user at index 0, the request id at 1, the checkout URL at 4
        ' and the token id at 5.
        Assert.Equal({"U1", "REQ-1", lcUrl, loRtn("response")("payment")("token_id").ToString()}, {laStored(0), laStored(1), laStored(4), laStored(5)}.Select(Function(v) v.ToString()))

        Dim loReq = Requests().Single(Function(r) r("path").ToString() = "/checkout/v1/payment")
        Dim lcBody = loReq("body").ToString()
        ' The signed text is five lines joined by LF with no trailing LF: Client-Id, Request-Id,
        ' Request-Timestamp, Request-Target and Digest of the exact body sent. The timestamp is
        ' read back from the header because the server sets it.
        Assert.Equal(Sign("Client-Id:MCH-1" & vbLf & "Request-Id:REQ-1" & vbLf & "Request-Timestamp:" & Header(loReq, "Request-Timestamp") & vbLf &
                          "Request-Target:/checkout/v1/payment" & vbLf & "Digest:" & Digest(lcBody)), Header(loReq, "Signature"))
        ' The signature is also stored as the ninth argument (index 8) of the respond call.
        Assert.Equal(laStored(8).ToString(), Header(loReq, "Signature"))
        ' The callback URL is the CBASH_URL_DOMAIN, then CSUCCESS_PATH, then "/?RequestId=" and
        ' the request id.
        Assert.Equal("http://shop/ok/?RequestId=REQ-1", JObject.Parse(lcBody)("order")("callback_url").ToString())
    End Sub

    <Fact>
    Public Sub CheckStatus_answers_the_gateway_status_or_its_error()
        Using loClient As New HttpClient()
            loClient.PostAsync(loExt.BaseUrl & "/_control/status/INV-1", New StringContent("{""status"":""SUCCESS""}")).Wait()
        End Using
        ' No CREF_NO is sent here, yet the status path must name INV-1, the reference of the
        ' stored request REQ-1.
        Dim loRtn = loApp.PostJson("api/JokulCheckout/JokulCheckStatus", New With {.CREF_CO_ID = "P1", .RequestId = "REQ-1", .LUpdatePayment = True, .CLOGIN_ID = "U1"})
        Assert.Equal("SUCCESS", loRtn("NotifyBody")("transaction")("status").ToString())
        ' The seventh argument (index 6) of the notify procedure is the transaction status.
        Assert.Equal("SUCCESS", Calls("RSP_PG_NOTIFY_PAYMENT_REQUEST_JOKUL").Single()(6).ToString())
        Dim loReq = Requests().Single(Function(r) r("path").ToString().StartsWith("/orders/"))
        Assert.Equal("/orders/v1/status/INV-1", loReq("path").ToString())
        ' The status request is signed over four lines only, without a Digest line.
        Assert.Equal(Sign("Client-Id:MCH-1" & vbLf & "Request-Id:REQ-1" & vbLf & "Request-Timestamp:" & Header(loReq, "Request-Timestamp") & vbLf &
                          "Request-Target:/orders/v1/status/INV-1"), Header(loReq, "Signature"))

        loRtn = loApp.PostJson("api/JokulCheckout/JokulCheckStatus", New With {.CREF_CO_ID = "P1", .RequestId = "REQ-2", .CREF_NO = "INV-UNKNOWN", .LUpdatePayment = True})
        ' The gateway's error code must come back under errorJokul.
        Assert.Equal("data_not_found", loRtn("errorJokul")("error")("code").ToString())
        ' The failed check is still recorded, as a second notify call with status EXPIRED.
        Assert.Equal("EXPIRED", Calls("RSP_PG_NOTIFY_PAYMENT_REQUEST_JOKUL")(1)(6).ToString())
    End Sub

    Private Function Notify(pcBody As String, pcKey As String) As Object
        ' The timestamp is UTC in the form yyyy-MM-ddTHH:mm:ssZ and is signed as text, exactly as
        ' in the header.
        Dim lcStamp = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
        ' Signs as the gateway would, over /Jokul/notify, the path NotifyRequest reports as its
        ' URL. pcKey lets a test sign with the wrong key.
        Dim loHeaders As New NameValueCollection From {{"Client-Id", "MCH-1"}, {"Request-Id", "N-1"}, {"Request-Timestamp", lcStamp}, {"Content-Type", "application/json"},
            {"Signature", Sign("Client-Id:MCH-1" & vbLf & "Request-Id:N-1" & vbLf & "Request-Timestamp:" & lcStamp & vbLf & "Request-Target:/Jokul/notify" & vbLf & "Digest:" & Digest(pcBody), pcKey)}}
        Dim loController As New JokulController()
        ' The controller reads the headers and raw body through this context rather than through a
        ' live request.
        loController.ControllerContext = New ControllerContext(New NotifyContext(loHeaders, pcBody), New RouteData(), loController)
        ' The action is called directly. The same body is bound to NotifyBodyDTO by hand, as model
        ' binding would do.
        Return loController.notify(JsonConvert.DeserializeObject(Of NotifyBodyDTO)(pcBody))
    End Function

    Private Const NOTIFY_BODY As String = "{""order"":{""invoice_number"":""INV-1"",""amount"":150000},""transaction"":{""status"":""SUCCESS"",""date"":""2024-05-01T10:00:00Z""," &
        """original_request_id"":""REQ-1""},""service"":{""id"":""VIRTUAL_ACCOUNT""},""acquirer"":{""id"":""BCA""},""channel"":{""id"":""VIRTUAL_ACCOUNT_BCA""},""virtual_account_info"":{""virtual_account_number"":""8808123""}}"

    <Fact>
    Public Sub Notify_records_the_payment_and_mails_the_booking()
        Notify(NOTIFY_BODY, SECRET)
        ' The expected arguments: the tenant from the booking info, the original request id, the
        ' service, acquirer, channel and account number, the status, and the date kept as its
        ' text. Five empty strings follow.
        Assert.Equal("[""TENANT1"",""REQ-1"",""VIRTUAL_ACCOUNT"",""BCA"",""VIRTUAL_ACCOUNT_BCA"",""8808123"",""SUCCESS"",""2024-05-01T10:00:00Z"","""","""","""","""",""""]",
                     Calls("RSP_PG_NOTIFY_PAYMENT_REQUEST_JOKUL").Single().ToString(Formatting.None))
        ' One payment-received mail per successful notification.
        Dim loMail = Mails().Single()
        Assert.Equal({"ann@example.com"}, Recipients(loMail))
        Assert.Equal("Payment received for your booking BK-7", loMail("subject").ToString())
        ' The language in the config row is en, so 150000 appears with a comma group separator.
        Assert.Contains("150,000", loMail("content")(0)("value").ToString())
        ' The outbox stays empty, so the mail was sent at once rather than queued.
        Assert.Equal(0, Outbox().Rows.Count)
    End Sub

    <Fact>
    Public Sub Notify_with_a_wrong_signature_records_nothing()
        ' A signature built with another key must stop the notification before the payment is
        ' recorded.
        Notify(NOTIFY_BODY, "not-the-secret")
        Assert.Empty(Calls("RSP_PG_NOTIFY_PAYMENT_REQUEST_JOKUL"))
    End Sub

    <Fact>
    Public Sub Notify_raises_when_the_payment_is_not_recorded()
        ' R_Db makes its log table on connect; the trigger then fails the procedure's call, as a procedure raising an error does.
        Using loConn = New R_BackEnd.R_Db().GetConnection()
        End Using
        ' The trigger aborts only the log insert for the notify procedure. That call then fails
        ' with this message, and every other call still logs.
        loApp.Exec("CREATE TRIGGER T_NOTIFY_FAILS BEFORE INSERT ON R_SP_LOG WHEN NEW.CPROC_NAME = 'RSP_PG_NOTIFY_PAYMENT_REQUEST_JOKUL' " &
                   "BEGIN SELECT RAISE(ABORT, 'Payment not recorded'); END")
        ' The procedure's failure must surface as an R_Exception carrying its message.
        Assert.Contains("Payment not recorded", Assert.Throws(Of R_Common.R_Exception)(Function() Notify(NOTIFY_BODY, SECRET)).Message)
        ' No mail goes out when the payment could not be recorded.
        Assert.Empty(Mails())
    End Sub

    <Fact>
    Public Sub BookingInfo_answers_the_booking_of_a_request_id()
        ' Looks up the booking by request id and answers a single object.
        Dim loRtn = loApp.PostJson("api/JokulCheckout/getBookingInfoJokul", New With {.CREQUEST_ID = "REQ-1"})
        Assert.Equal("P1", loRtn("CPROPERTY_ID").ToString())
        Assert.Equal("TENANT1", loRtn("CTENANT_ID").ToString())
        Assert.Equal("[""REQ-1""]", Calls("RSP_BF_GET_BOOKING_INFO_JOKUL").Single().ToString(Formatting.None))
    End Sub

    <Fact>
    Public Sub PaymentMails_queue_and_send_the_success_and_link_mails()
        ' The route is spelled tesSendMail. The response body is passed as the assertion message,
        ' so a failure shows the server's error.
        Dim loResp = loApp.Post("api/JokulCheckout/tesSendMail", New With {.CREF_CO_ID = "P1", .CREF_NO = "REQ-1", .IAMOUNT = 150000}, loApp.PublicToken())
        Assert.True(loResp.IsSuccessStatusCode, loResp.Content.ReadAsStringAsync().Result)
        ' The link mail is posted to the controller's root route. CMEMBER_ID lists two addresses
        ' separated by a semicolon.
        loApp.PostJson("api/JokulCheckout", New With {.CURL_JOKUL = "http://pay/x?a=1", .CLANGUAGE_ID = "id", .CONLINE_BOOKING_CODE = "BK-9",
            .CMEMBER_ID = "bob@example.com;carl@example.com", .CAMOUNT = "250000", .CGUID = "REQ-9"})

        Dim laMails = Mails()
        ' The success mail for REQ-1 must come first, then the link mail.
        Assert.Equal(2, laMails.Count)
        Assert.Equal({"ann@example.com"}, Recipients(laMails(0)))
        Assert.Equal("Payment received for your booking BK-7", laMails(0)("subject").ToString())
        Assert.Equal({"bob@example.com", "carl@example.com"}, Recipients(laMails(1)))
        ' CLANGUAGE_ID id gives an Indonesian subject for the link mail.
        Assert.Equal("Pembayaran untuk pemesanan BK-9", laMails(1)("subject").ToString())
        Assert.Contains("<a href=""http://pay/x?a=1"">", laMails(1)("content")(0)("value").ToString())
        ' In the Indonesian mail, 250000 is written with a dot group separator as 250.000.
        Assert.Contains("250.000", laMails(1)("content")(0)("value").ToString())
        Assert.Equal("no-reply@galtelio.local", laMails(1)("from")("email").ToString())
        Assert.Equal(0, Outbox().Rows.Count)
    End Sub

    Private Sub QueueRow(pcId As String, pcTo As String, Optional pcValidUntil As String = "")
        ' Inserts one queued mail with subject and body derived from its id. An empty CVALID_UNTIL
        ' is the default, and the expired case passes an old date.
        loApp.Exec("INSERT INTO GST_EMAIL_OUTBOX (CEMAIL_ID, CEMAIL_FROM, CEMAIL_TO, CEMAIL_SUBJECT, CEMAIL_BODY, CVALID_UNTIL) VALUES ('" &
                   pcId & "', 'from@example.com', '" & pcTo & "', 'Subject " & pcId & "', 'Body " & pcId & "', '" & pcValidUntil & "')")
    End Sub

    <Fact>
    Public Sub SendAll_sends_every_due_row_and_deletes_it_with_its_attachments()
        ' CEMAIL_TO can hold several addresses separated by a comma and a space.
        QueueRow("M1", "a@example.com, b@example.com")
        QueueRow("M2", "c@example.com")
        ' One attachment for M1 with sequence 1, name "report" and extension "pdf".
        loApp.Exec("INSERT INTO GST_EMAIL_ATTACHMENT VALUES ('M1', 1, 'report', 'pdf', X'255044462D')")
        ' R_SendAll must send every due row of the outbox.
        Call New R_EmailAPI.R_SendAPI("key").R_SendAll()

        Dim laMails = Mails()
        ' The send order is not fixed, so the subjects are sorted before comparing.
        Assert.Equal({"Subject M1", "Subject M2"}, laMails.Select(Function(m) m("subject").ToString()).OrderBy(Function(s) s))
        Dim loM1 = laMails.Single(Function(m) m("subject").ToString() = "Subject M1")
        Assert.Equal({"a@example.com", "b@example.com"}, Recipients(loM1))
        ' The attachment file name is built as "1 of 1_" plus the name and extension.
        Assert.Equal("1 of 1_report.pdf", loM1("attachments")(0)("filename").ToString())
        Assert.Equal(0, Outbox().Rows.Count)
        ' Sending a row also deletes its attachments.
        Assert.Equal(0, loApp.Exec("SELECT * FROM GST_EMAIL_ATTACHMENT").Rows.Count)
    End Sub

    ''' <summary>
    ''' An expired row is removed without error and without a mail. An empty recipient, or a mail
    ''' host that does not answer 202, keeps the row and raises.
    ''' </summary>
    <Theory>
    <InlineData("expired", False, "")>
    <InlineData("noto", True, "Empty Email To field")>
    <InlineData("non202", True, "Error Code ")>
    Public Sub SendById_branches(pcCase As String, plKept As Boolean, pcMessage As String)
        QueueRow("M1", If(pcCase = "noto", "", "a@example.com"), If(pcCase = "expired", "20000101", ""))
        If pcCase = "non202" Then ExternalStandIn.SetSetting("SENDGRID_HOST", loExt.BaseUrl & "/not-sendgrid")
        ' Record.Exception captures the error, so the row's state can be checked afterwards.
        Dim loError = Record.Exception(Sub() Call New R_EmailAPI.R_SendAPI("key").R_SendById("M1"))

        Assert.Equal(plKept, loError IsNot Nothing)
        Assert.Empty(Mails())
        Dim loRows = Outbox()
        Assert.Equal(If(plKept, 1, 0), loRows.Rows.Count)
        If plKept Then
            ' A kept row is flagged as an error, set back to status "00", and given the failure
            ' message.
            Assert.True(CBool(loRows.Rows(0)("LFLAG_ERROR")))
            Assert.Equal("00", loRows.Rows(0)("CSTATUS").ToString())
            Assert.StartsWith(pcMessage, loRows.Rows(0)("CERROR_MESSAGE").ToString())
        End If
    End Sub

    <Fact>
    Public Sub SendById_sends_once_when_two_runs_read_the_row()
        QueueRow("M1", "a@example.com")
        ' The listener starts a second send of M1 in the middle of the first, on the same thread.
        Dim loSecondRun As New SecondRunAtClaim()
        ' Trace.Listeners is process-wide, so the listener is removed in Finally even when the
        ' send throws.
        Trace.Listeners.Add(loSecondRun)
        Try
            Call New R_EmailAPI.R_SendAPI("key").R_SendById("M1")
        Finally
            Trace.Listeners.Remove(loSecondRun)
        End Try
        ' Even though two runs read M1, only one mail may go out.
        Assert.Single(Mails())
        Assert.Equal(0, Outbox().Rows.Count)
    End Sub

    ''' <summary>A second run of the row, started when the first has read it and is about to claim it.</summary>
    Private Class SecondRunAtClaim
        Inherits TraceListener
        ''' <summary>
        ''' Set on the first match. The nested send writes the same trace line, and without this
        ''' flag it would start yet another send.
        ''' </summary>
        Private llStarted As Boolean

        ''' <summary>
        ''' Only WriteLine is inspected, so partial writes are ignored.
        ''' </summary>
        Public Overrides Sub Write(message As String)
        End Sub

        Public Overrides Sub WriteLine(message As String)
            ' A line ending in "- Set Process Status and Process Date" marks the point where the
            ' first run has read the row and is about to claim it.
            If Not llStarted AndAlso message.EndsWith("- Set Process Status and Process Date") Then
                llStarted = True
                Call New R_EmailAPI.R_SendAPI("key").R_SendById("M1")
            End If
        End Sub
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        loExt.Dispose()
        loApp.Dispose()
    End Sub

    ''' <summary>The MVC request of the gateway's notification: its headers, raw body and path.</summary>
    Private Class NotifyContext
        Inherits HttpContextBase
        Private ReadOnly loRequest As NotifyRequest
        ''' <summary>
        ''' HttpContextBase and HttpServerUtilityBase members that are not overridden throw
        ''' NotImplementedException. So only Request and Server work for the action.
        ''' </summary>
        Private ReadOnly loServer As New HtmlServer()

        Public Sub New(poHeaders As NameValueCollection, pcBody As String)
            ' The body is wrapped as UTF-8 bytes, the same encoding Digest hashes, so the signed
            ' digest matches what the controller reads.
            loRequest = New NotifyRequest(poHeaders, New MemoryStream(Encoding.UTF8.GetBytes(pcBody)))
        End Sub

        Public Overrides ReadOnly Property Request As HttpRequestBase
            Get
                Return loRequest
            End Get
        End Property

        Public Overrides ReadOnly Property Server As HttpServerUtilityBase
            Get
                Return loServer
            End Get
        End Property
    End Class

    Private Class NotifyRequest
        Inherits HttpRequestBase
        Private ReadOnly loHeaders As NameValueCollection
        Private ReadOnly loBody As Stream

        Public Sub New(poHeaders As NameValueCollection, poBody As Stream)
            loHeaders = poHeaders
            loBody = poBody
        End Sub

        Public Overrides ReadOnly Property Headers As NameValueCollection
            Get
                Return loHeaders
            End Get
        End Property

        Public Overrides ReadOnly Property InputStream As Stream
            Get
                Return loBody
            End Get
        End Property

        Public Overrides ReadOnly Property Url As Uri
            Get
                ' Its path /Jokul/notify is the Request-Target that Notify signs.
                Return New Uri("http://127.0.0.1:8090/Jokul/notify")
            End Get
        End Property
    End Class

    Private Class HtmlServer
        Inherits HttpServerUtilityBase

        Public Overrides Function HtmlEncode(s As String) As String
            ' Encodes through WebUtility, so no live server is needed.
            Return Net.WebUtility.HtmlEncode(s)
        End Function
    End Class
End Class
