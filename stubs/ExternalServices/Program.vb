' STAND-IN: this program stands in for the external HTTP servers that the code calls and that
' cannot be had on this machine: the payment gateway (004 JokulCLS), SendGrid (003 R_SendAPI), the
' B2B partner API and its token service (001 B2BController, TokenUserController), and the OAuth
' token URL of an auth-provider plug-in (006 R_AuthProviderBase). It is no part of the product.
'
' Start: mono ExternalServices.exe [PORT] [DATADIR]  (defaults 18080 and a folder "data" beside
' the exe). It listens on http://127.0.0.1:PORT/ only.
'
' Routes (paths with repeated slashes collapsed):
'   GET  /_health                        200 "ok"
'   POST .../checkout/v1/payment         payment request  -> token id and checkout URL
'   GET  .../orders/v1/status/{invoice}  status check     -> PENDING until set, 404 if unknown
'   POST /_control/status/{invoice}      a test sets the status: {"status":"SUCCESS", ...}
'   GET  /checkout/{token}               the checkout URL handed out: a one-line text page
'   POST /v3/mail/send                   SendGrid: 202, empty body
'   POST /oauth/token                    OAuth client_credentials / refresh_token grant
'   POST /partner/token                  partner token service (x-client-id, x-timestamp, x-signature)
'   any other path                       partner API: needs an issued token in Authorization, answers
'                                        the file DATADIR/api/<name>.json, where <name> is the path
'                                        without its leading and trailing "/" and with every other
'                                        "/" turned into "_": /partner/P1/docs/list -> partner_P1_docs_list
'
' Data folder:
'   requests.jsonl  every request received, one JSON object a line: time, method, path, query,
'                   headers, body
'   clients.json    {"clientId":"secret", ...}: partner and OAuth clients (read on every request)
'   payments.json   the gateway's payments by invoice number (written by this program)
'   api/*.json      partner API answers, supplied by a run
Module Program

    Private Const PartnerTokenPath As String = "/partner/token"
    Private Const TokenLifetimeSeconds As Integer = 900

    Private _dataDir As String
    Private _baseUrl As String
    Private ReadOnly _lock As New Object
    Private _payments As JObject
    Private ReadOnly _accessTokens As New Dictionary(Of String, DateTime)
    Private ReadOnly _refreshTokens As New Dictionary(Of String, String)

    ''' <summary>One answer: status code, content type and body text.</summary>
    Private Class Reply
        Public Status As Integer
        Public ContentType As String
        Public Body As String
    End Class

    Sub Main(args As String())
        Dim lnPort As Integer = If(args.Length > 0, CInt(args(0)), 18080)
        _dataDir = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
        _dataDir = Path.GetFullPath(_dataDir)
        Directory.CreateDirectory(_dataDir)
        _baseUrl = "http://127.0.0.1:" & lnPort

        Dim lcPayments = Path.Combine(_dataDir, "payments.json")
        _payments = If(File.Exists(lcPayments), JObject.Parse(File.ReadAllText(lcPayments)), New JObject)

        Dim loListener As New HttpListener
        loListener.Prefixes.Add(_baseUrl & "/")
        loListener.Start()
        Console.WriteLine("External services stand-in on " & _baseUrl & "/, data in " & _dataDir)

        Do
            Dim loContext = loListener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub() Handle(loContext))
        Loop
    End Sub

    Private Sub Handle(poContext As HttpListenerContext)
        Dim loRequest = poContext.Request
        Dim loReply As Reply
        Try
            Dim lcBody As String
            Using loReader As New StreamReader(loRequest.InputStream, Encoding.UTF8)
                lcBody = loReader.ReadToEnd()
            End Using
            ' RawUrl rather than Url: a doubled slash at the start must not be read as a host.
            Dim lcRaw = loRequest.RawUrl
            Dim lnQuery = lcRaw.IndexOf("?"c)
            Dim lcQuery = If(lnQuery >= 0, lcRaw.Substring(lnQuery + 1), "")
            Dim lcPath = If(lnQuery >= 0, lcRaw.Substring(0, lnQuery), lcRaw)
            lcPath = RegularExpressions.Regex.Replace(lcPath, "/{2,}", "/")

            Record(loRequest, lcPath, lcQuery, lcBody)
            loReply = Route(loRequest, lcPath, lcBody)
        Catch ex As JsonReaderException
            loReply = ErrorReply(400, "invalid_parameter", "Body is not valid JSON: " & ex.Message)
        Catch ex As Exception
            loReply = ErrorReply(500, "stand_in_error", ex.Message)
        End Try

        Try
            Dim laBytes = Encoding.UTF8.GetBytes(loReply.Body)
            poContext.Response.StatusCode = loReply.Status
            poContext.Response.ContentType = loReply.ContentType
            poContext.Response.ContentLength64 = laBytes.Length
            poContext.Response.OutputStream.Write(laBytes, 0, laBytes.Length)
            poContext.Response.Close()
        Catch ex As Exception
            ' Mono's listener answers a POST without Content-Length with 411 itself, and the
            ' response is already closed when it reaches here.
            Console.Error.WriteLine("answer to " & loRequest.HttpMethod & " " & loRequest.RawUrl & " failed: " & ex.Message)
        End Try
    End Sub

    Private Function Route(poRequest As HttpListenerRequest, pcPath As String, pcBody As String) As Reply
        Dim lcMethod = poRequest.HttpMethod.ToUpperInvariant()
        If lcMethod = "GET" AndAlso pcPath = "/_health" Then Return New Reply With {.Status = 200, .ContentType = "text/plain", .Body = "ok"}
        If lcMethod = "POST" AndAlso pcPath.StartsWith("/_control/status/") Then Return SetStatus(Uri.UnescapeDataString(pcPath.Substring(17)), pcBody)
        If lcMethod = "POST" AndAlso pcPath.EndsWith("/checkout/v1/payment") Then Return Payment(poRequest, pcBody)
        Dim lnStatus = pcPath.IndexOf("/orders/v1/status/")
        If lcMethod = "GET" AndAlso lnStatus >= 0 Then Return Status(Uri.UnescapeDataString(pcPath.Substring(lnStatus + 18)))
        If lcMethod = "GET" AndAlso pcPath.StartsWith("/checkout/") Then Return CheckoutPage(pcPath.Substring(10))
        If lcMethod = "POST" AndAlso pcPath = "/v3/mail/send" Then Return New Reply With {.Status = 202, .ContentType = "text/plain", .Body = ""}
        If lcMethod = "POST" AndAlso pcPath = "/oauth/token" Then Return OAuthToken(poRequest, pcBody)
        If lcMethod = "POST" AndAlso pcPath = PartnerTokenPath Then Return PartnerToken(poRequest)
        Return PartnerDocument(poRequest, pcPath)
    End Function

    ' ---- Payment gateway ------------------------------------------------------------------------

    ''' <summary>Answers a payment request with a fresh token id and checkout URL, and keeps the
    ''' invoice as PENDING.</summary>
    Private Function Payment(poRequest As HttpListenerRequest, pcBody As String) As Reply
        Dim loParam = JObject.Parse(pcBody)
        Dim loOrder = CType(loParam("order"), JObject)
        If loOrder Is Nothing OrElse String.IsNullOrEmpty(CStr(loOrder("invoice_number"))) Then
            Return ErrorReply(400, "invalid_parameter", "order.invoice_number is missing")
        End If
        Dim lcInvoice = CStr(loOrder("invoice_number"))
        Dim lcTokenId = Guid.NewGuid().ToString("N")
        Dim lnDue = If(loParam.SelectToken("payment.payment_due_date") IsNot Nothing, CInt(loParam.SelectToken("payment.payment_due_date")), 0)
        If lnDue <= 0 Then lnDue = 60

        SyncLock _lock
            _payments(lcInvoice) = New JObject From {
                {"invoice_number", lcInvoice},
                {"amount", loOrder("amount")},
                {"request_id", poRequest.Headers("Request-Id")},
                {"token_id", lcTokenId},
                {"status", "PENDING"},
                {"date", UtcStamp()},
                {"extra", New JObject}}
            SavePayments()
        End SyncLock

        Dim loResultOrder = CType(loOrder.DeepClone(), JObject)
        loResultOrder("amount") = CStr(loOrder("amount"))
        loResultOrder("session_id") = Guid.NewGuid().ToString("N")

        Dim loResult As New JObject From {
            {"message", New JArray("SUCCESS")},
            {"response", New JObject From {
                {"order", loResultOrder},
                {"payment", New JObject From {
                    {"payment_method_types", If(loParam.SelectToken("payment.payment_method_types"), New JArray)},
                    {"payment_due_date", lnDue},
                    {"token_id", lcTokenId},
                    {"url", _baseUrl & "/checkout/" & lcTokenId},
                    {"expired_date", DateTime.Now.AddMinutes(lnDue).ToString("yyyyMMddHHmmss")}}},
                {"customer", If(loParam("customer"), New JObject)},
                {"uuid", Guid.NewGuid().ToString()},
                {"headers", New JObject From {
                    {"request_id", poRequest.Headers("Request-Id")},
                    {"signature", poRequest.Headers("Signature")},
                    {"date", UtcStamp()},
                    {"client_id", poRequest.Headers("Client-Id")}}}}}}
        Return JsonReply(200, loResult)
    End Function

    ''' <summary>Answers a status check in the notification's shape; sections that a test's
    ''' control call supplied (service, channel, virtual_account_info ...) are merged in.</summary>
    Private Function Status(pcInvoice As String) As Reply
        Dim loPayment As JObject
        SyncLock _lock
            loPayment = CType(_payments(pcInvoice), JObject)
        End SyncLock
        If loPayment Is Nothing Then
            Return ErrorReply(404, "data_not_found", "No payment with invoice number " & pcInvoice)
        End If
        Dim loResult As New JObject From {
            {"order", New JObject From {{"invoice_number", pcInvoice}, {"amount", loPayment("amount")}}},
            {"transaction", New JObject From {
                {"status", loPayment("status")},
                {"date", loPayment("date")},
                {"original_request_id", loPayment("request_id")}}},
            {"service", New JObject From {{"id", ""}}},
            {"acquirer", New JObject From {{"id", ""}}},
            {"channel", New JObject From {{"id", ""}}}}
        If loPayment("extra") IsNot Nothing Then loResult.Merge(loPayment("extra"))
        Return JsonReply(200, loResult)
    End Function

    ''' <summary>A test's own call: sets an invoice's status (creating the invoice if the gateway
    ''' has not seen it). Every other member of the body is merged into later status answers.</summary>
    Private Function SetStatus(pcInvoice As String, pcBody As String) As Reply
        Dim loBody = JObject.Parse(pcBody)
        Dim lcStatus = CStr(loBody("status"))
        If String.IsNullOrEmpty(lcStatus) Then Return ErrorReply(400, "invalid_parameter", "status is missing")
        loBody.Remove("status")
        SyncLock _lock
            Dim loPayment = CType(_payments(pcInvoice), JObject)
            If loPayment Is Nothing Then
                loPayment = New JObject From {{"invoice_number", pcInvoice}, {"amount", 0}, {"request_id", ""}, {"token_id", ""}}
                _payments(pcInvoice) = loPayment
            End If
            loPayment("status") = lcStatus
            loPayment("date") = UtcStamp()
            loPayment("extra") = loBody
            SavePayments()
            Return JsonReply(200, loPayment)
        End SyncLock
    End Function

    Private Function CheckoutPage(pcTokenId As String) As Reply
        SyncLock _lock
            For Each loItem In _payments.Properties()
                If CStr(loItem.Value("token_id")) = pcTokenId AndAlso pcTokenId <> "" Then
                    Return New Reply With {.Status = 200, .ContentType = "text/plain",
                        .Body = "Checkout stand-in: invoice " & loItem.Name & ", amount " & CStr(loItem.Value("amount")) & ", status " & CStr(loItem.Value("status"))}
                End If
            Next
        End SyncLock
        Return ErrorReply(404, "data_not_found", "No checkout " & pcTokenId)
    End Function

    Private Sub SavePayments()
        File.WriteAllText(Path.Combine(_dataDir, "payments.json"), _payments.ToString(Formatting.Indented))
    End Sub

    ' ---- Partner API and its token service --------------------------------------------------------

    ''' <summary>Checks x-signature = lower-case hex HMAC-SHA256 of "clientId|timestamp" keyed with
    ''' the client's secret, and answers a fresh token.</summary>
    Private Function PartnerToken(poRequest As HttpListenerRequest) As Reply
        Dim lcClientId = poRequest.Headers("x-client-id")
        Dim lcTimestamp = poRequest.Headers("x-timestamp")
        Dim lcSignature = poRequest.Headers("x-signature")
        If String.IsNullOrEmpty(lcClientId) OrElse String.IsNullOrEmpty(lcTimestamp) OrElse String.IsNullOrEmpty(lcSignature) Then
            Return ErrorReply(401, "unauthorized", "x-client-id, x-timestamp and x-signature are required")
        End If
        Dim lcSecret As String = Nothing
        If Not ReadClients().TryGetValue(lcClientId, lcSecret) Then
            Return ErrorReply(401, "unauthorized", "Unknown client " & lcClientId)
        End If
        Dim lcExpected As String
        Using loHmac As New HMACSHA256(Encoding.ASCII.GetBytes(lcSecret))
            lcExpected = BitConverter.ToString(loHmac.ComputeHash(Encoding.ASCII.GetBytes(lcClientId & "|" & lcTimestamp))).Replace("-", "").ToLowerInvariant()
        End Using
        If Not String.Equals(lcExpected, lcSignature, StringComparison.OrdinalIgnoreCase) Then
            Return ErrorReply(401, "invalid_signature", "x-signature does not match")
        End If
        Dim loToken As New JObject From {
            {"access_token", IssueAccessToken()},
            {"token_type", "Bearer"},
            {"expires_in", TokenLifetimeSeconds}}
        Return JsonReply(200, New JObject From {{"data", New JArray(loToken)}})
    End Function

    ''' <summary>Any other path: answers the file that a run supplied, once the Authorization
    ''' header carries a token this program issued (with or without "Bearer ").</summary>
    Private Function PartnerDocument(poRequest As HttpListenerRequest, pcPath As String) As Reply
        Dim lcToken = If(poRequest.Headers("Authorization"), "").Trim()
        If lcToken.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then lcToken = lcToken.Substring(7).Trim()
        Dim ldExpiry As DateTime
        Dim llValid As Boolean
        SyncLock _lock
            llValid = _accessTokens.TryGetValue(lcToken, ldExpiry) AndAlso ldExpiry > DateTime.UtcNow
        End SyncLock
        If Not llValid Then Return ErrorReply(401, "unauthorized", "Missing, unknown or expired token")

        Dim lcName = pcPath.Trim("/"c).Replace("/"c, "_"c).Replace("\"c, "_"c)
        Dim lcFile = Path.Combine(_dataDir, "api", lcName & ".json")
        If lcName = "" OrElse Not File.Exists(lcFile) Then
            Return ErrorReply(404, "not_found", "No file api/" & lcName & ".json for " & pcPath)
        End If
        Return New Reply With {.Status = 200, .ContentType = "application/json", .Body = File.ReadAllText(lcFile)}
    End Function

    ' ---- OAuth token URL -------------------------------------------------------------------------

    ''' <summary>client_credentials: client_id/client_secret (form, JSON or Basic) must match
    ''' clients.json. refresh_token: the refresh token must be one this program issued (and the
    ''' client's credentials must match when they are sent). Each refresh token is used once.</summary>
    Private Function OAuthToken(poRequest As HttpListenerRequest, pcBody As String) As Reply
        Dim loParams = ReadParameters(poRequest, pcBody)
        Dim lcClientId = Param(loParams, "client_id")
        Dim lcClientSecret = Param(loParams, "client_secret")
        Dim lcBasic = If(poRequest.Headers("Authorization"), "")
        If lcClientId = "" AndAlso lcBasic.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then
            Dim laPair = Encoding.UTF8.GetString(Convert.FromBase64String(lcBasic.Substring(6).Trim())).Split(New Char() {":"c}, 2)
            lcClientId = laPair(0)
            lcClientSecret = If(laPair.Length > 1, laPair(1), "")
        End If

        Dim llCredentialsGiven = lcClientId <> ""
        If llCredentialsGiven Then
            Dim lcSecret As String = Nothing
            If Not ReadClients().TryGetValue(lcClientId, lcSecret) OrElse lcSecret <> lcClientSecret Then
                Return OAuthError(401, "invalid_client", "Wrong client_id or client_secret")
            End If
        End If

        Select Case Param(loParams, "grant_type")
            Case "client_credentials"
                If Not llCredentialsGiven Then Return OAuthError(401, "invalid_client", "client_id and client_secret are required")
            Case "refresh_token"
                Dim lcRefresh = Param(loParams, "refresh_token")
                Dim lcOwner As String = Nothing
                SyncLock _lock
                    If Not _refreshTokens.TryGetValue(lcRefresh, lcOwner) OrElse (llCredentialsGiven AndAlso lcOwner <> lcClientId) Then
                        Return OAuthError(400, "invalid_grant", "Unknown refresh_token")
                    End If
                    _refreshTokens.Remove(lcRefresh)
                End SyncLock
                lcClientId = lcOwner
            Case Else
                Return OAuthError(400, "unsupported_grant_type", "grant_type must be client_credentials or refresh_token")
        End Select

        Dim lcNewRefresh = Guid.NewGuid().ToString("N")
        SyncLock _lock
            _refreshTokens(lcNewRefresh) = lcClientId
        End SyncLock
        Return JsonReply(200, New JObject From {
            {"access_token", IssueAccessToken()},
            {"token_type", "Bearer"},
            {"expires_in", TokenLifetimeSeconds},
            {"refresh_token", lcNewRefresh}})
    End Function

    ''' <summary>Reads a form-urlencoded or JSON body into name/value pairs.</summary>
    Private Function ReadParameters(poRequest As HttpListenerRequest, pcBody As String) As Dictionary(Of String, String)
        Dim loResult As New Dictionary(Of String, String)
        If pcBody.TrimStart().StartsWith("{") Then
            For Each loItem In JObject.Parse(pcBody).Properties()
                loResult(loItem.Name) = CStr(loItem.Value)
            Next
        Else
            For Each lcPair In pcBody.Split("&"c)
                If lcPair = "" Then Continue For
                Dim laPart = lcPair.Split(New Char() {"="c}, 2)
                loResult(Uri.UnescapeDataString(laPart(0).Replace("+", " "))) = If(laPart.Length > 1, Uri.UnescapeDataString(laPart(1).Replace("+", " ")), "")
            Next
        End If
        Return loResult
    End Function

    Private Function Param(poParams As Dictionary(Of String, String), pcName As String) As String
        Dim lcValue As String = Nothing
        Return If(poParams.TryGetValue(pcName, lcValue) AndAlso lcValue IsNot Nothing, lcValue, "")
    End Function

    ' ---- Shared helpers ----------------------------------------------------------------------------

    Private Function IssueAccessToken() As String
        Dim lcToken = Guid.NewGuid().ToString("N")
        SyncLock _lock
            _accessTokens(lcToken) = DateTime.UtcNow.AddSeconds(TokenLifetimeSeconds)
        End SyncLock
        Return lcToken
    End Function

    ''' <summary>DATADIR/clients.json, {"clientId":"secret",...}; no file means no clients.</summary>
    Private Function ReadClients() As Dictionary(Of String, String)
        Dim loResult As New Dictionary(Of String, String)
        Dim lcFile = Path.Combine(_dataDir, "clients.json")
        If File.Exists(lcFile) Then
            For Each loItem In JObject.Parse(File.ReadAllText(lcFile)).Properties()
                loResult(loItem.Name) = CStr(loItem.Value)
            Next
        End If
        Return loResult
    End Function

    Private Sub Record(poRequest As HttpListenerRequest, pcPath As String, pcQuery As String, pcBody As String)
        Dim loHeaders As New JObject
        For Each lcName As String In poRequest.Headers.AllKeys
            loHeaders(lcName) = poRequest.Headers(lcName)
        Next
        Dim loLine As New JObject From {
            {"time", DateTime.UtcNow.ToString("o")},
            {"method", poRequest.HttpMethod},
            {"path", pcPath},
            {"query", pcQuery},
            {"headers", loHeaders},
            {"body", pcBody}}
        SyncLock _lock
            File.AppendAllText(Path.Combine(_dataDir, "requests.jsonl"), loLine.ToString(Formatting.None) & vbLf)
        End SyncLock
    End Sub

    Private Function UtcStamp() As String
        Return DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
    End Function

    Private Function JsonReply(pnStatus As Integer, poBody As JToken) As Reply
        Return New Reply With {.Status = pnStatus, .ContentType = "application/json", .Body = poBody.ToString(Formatting.None)}
    End Function

    ''' <summary>The gateway's error shape (JokulStatusError): {"error":{"code":..,"message":..}}.
    ''' The partner API and the control route answer the same shape.</summary>
    Private Function ErrorReply(pnStatus As Integer, pcCode As String, pcMessage As String) As Reply
        Return JsonReply(pnStatus, New JObject From {{"error", New JObject From {{"code", pcCode}, {"message", pcMessage}}}})
    End Function

    ''' <summary>OAuth's error shape (RFC 6749): {"error":..,"error_description":..}.</summary>
    Private Function OAuthError(pnStatus As Integer, pcError As String, pcDescription As String) As Reply
        Return JsonReply(pnStatus, New JObject From {{"error", pcError}, {"error_description", pcDescription}})
    End Function

End Module
