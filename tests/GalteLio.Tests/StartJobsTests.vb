Imports System.Net
Imports Newtonsoft.Json.Linq
Imports R_AuthProviderCommon.DTOs
Imports R_AuthProviderCommon.Helpers

''' <summary>The start's own jobs: the HMAC token, the public token and the global authorization.</summary>
Public Class StartJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own TestApp, because xUnit builds a new instance of the class for every
    ''' test. That means a new database folder, a new HttpClient and new application state each
    ''' time, and Dispose tears them down.
    ''' </summary>
    Private ReadOnly loApp As New TestApp()

    ''' <summary>
    ''' Builds a client-credentials request signed the way the server checks it. The signature
    ''' covers the same client id, secret, timestamp string and exact body text that are sent, so
    ''' changing lcBody after signing would make the signature disagree with the request.
    ''' </summary>
    Private Function PostHmac(pcClientId As String, pcSecret As String, plTimestamp As Long) As HttpResponseMessage
        Dim lcBody = "{""grant_type"":""client_credentials""}"
        ' The timestamp becomes a string once and feeds both the header and the signature, so the
        ' two match character for character.
        Dim lcTimestamp = plTimestamp.ToString()
        Dim loReq As New HttpRequestMessage(HttpMethod.Post, "api/Auth") With {
            .Content = New StringContent(lcBody, Encoding.UTF8, "application/json")}
        loReq.Headers.Add("X-CLIENT-ID", pcClientId)
        loReq.Headers.Add("X-TIMESTAMP", lcTimestamp)
        loReq.Headers.Add("X-SIGNATURE", R_AuthHelper.R_GetHeaderSignature(New R_SignatureParameterDTO With {
            .ClientId = pcClientId, .ClientSecret = pcSecret, .Timestamp = lcTimestamp, .Body = lcBody}))
        Return loApp.Client.SendAsync(loReq).Result
    End Function

    <Fact>
    Public Sub HmacToken_answers_a_jwt_for_the_client_secret_in_the_database()
        ' The server looks the client up in this row. The same client id sent with another secret
        ' is refused below, which shows the secret is read from here.
        loApp.Exec("INSERT INTO SAB_API_CLIENT_CREDENTIALS (CCLIENT_ID, CCLIENT_SECRET, CCLIENT_NAME, LACTIVE) VALUES ('mobile', 'hmac-secret', 'Mobile', 1)")
        ' Current Unix seconds keep the timestamp close to server time, and the same value is
        ' reused for the refused call.
        Dim llNow = DateTimeOffset.UtcNow.ToUnixTimeSeconds()

        Dim loResp = PostHmac("mobile", "hmac-secret", llNow)
        Assert.Equal(HttpStatusCode.OK, loResp.StatusCode)
        ' The access_token member of the JSON answer must pass R_VerifyJWT, whose Task result is
        ' awaited through .Result.
        Dim lcToken = JObject.Parse(loResp.Content.ReadAsStringAsync().Result)("access_token").ToString()
        Assert.True(R_AuthHelper.R_VerifyJWT(lcToken).Result)
        ' The secret comes from SAB_API_CLIENT_CREDENTIALS through AuthService.
        Assert.Equal(HttpStatusCode.Unauthorized, PostHmac("mobile", "wrong-secret", llNow).StatusCode)
    End Sub

    <Fact>
    Public Sub PublicToken_is_issued_for_a_registered_client_only()
        ' PublicToken registers the test client and goes through PublicTokenService, so a
        ' non-empty token shows the registered path works.
        Assert.False(String.IsNullOrEmpty(loApp.PublicToken()))

        ' The client and customer match the registered row, but the secret does not, and the
        ' refusal body carries code 4003.
        Dim loResp = loApp.Post("api/PublicTokenManagement/PublicTokenService",
                                New With {.CLIENT_ID = TestApp.CLIENT_ID, .CLIENT_SECRET = "wrong", .CCUSTOMER_ID = TestApp.CUSTOMER_ID}, Nothing)
        Assert.False(loResp.IsSuccessStatusCode)
        Assert.Contains("4003", loResp.Content.ReadAsStringAsync().Result)
    End Sub

    ''' <summary>
    ''' Lets a test leave out exactly one thing the authorization filter checks: the bearer token
    ''' (Nothing omits the header), CLIENT_ID or CCUSTOMER_ID. TryAddWithoutValidation sends the
    ''' Authorization value as given, even when it has been tampered with.
    ''' </summary>
    Private Function CallProtected(pcToken As String, plClient As Boolean, plCustomer As Boolean) As HttpResponseMessage
        Dim loReq As New HttpRequestMessage(HttpMethod.Post, PROTECTED_ROUTE) With {
            .Content = New StringContent("{}", Encoding.UTF8, "application/json")}
        If pcToken IsNot Nothing Then loReq.Headers.TryAddWithoutValidation("Authorization", "Bearer " & pcToken)
        If plClient Then loReq.Headers.Add("CLIENT_ID", TestApp.CLIENT_ID)
        If plCustomer Then loReq.Headers.Add("CCUSTOMER_ID", TestApp.CUSTOMER_ID)
        Return loApp.Client.SendAsync(loReq).Result
    End Function

    Private Const PROTECTED_ROUTE As String = "api/v1_PMI00100/getPackageCategoriesList"

    <Fact>
    Public Sub Authorization_passes_a_valid_public_token()
        Dim loResp = CallProtected(loApp.PublicToken(), True, True)
        Assert.Equal(HttpStatusCode.OK, loResp.StatusCode)
    End Sub

    <Theory>
    <InlineData("none", "4004")>
    <InlineData("noclient", "4005")>
    <InlineData("nocustomer", "4005")>
    <InlineData("invalid", "4006")>
    <InlineData("expired", "4007")>
    Public Sub Authorization_refuses(pcCase As String, pcCode As String)
        ' The token settings live in application state and are read when a token is issued. With
        ' ExpiredMode MINUTE, -5 makes the next token five minutes old, past the one-minute
        ' tolerance set in TestApp, and the filter answers 4007.
        If pcCase = "expired" Then
            HttpContext.Current.Application("R_PUBLIC_TOKEN_PARAMETER").ExpiredValue = -5
        End If
        ' A token is fetched even for "none", so each case differs from a passing call in exactly
        ' one respect.
        Dim lcToken = loApp.PublicToken()
        Dim loResp As HttpResponseMessage
        Select Case pcCase
            Case "none" : loResp = CallProtected(Nothing, True, True)
            Case "noclient" : loResp = CallProtected(lcToken, False, True)
            Case "nocustomer" : loResp = CallProtected(lcToken, True, False)
            ' One appended character keeps the token's shape but breaks its content, and the
            ' filter reports this as 4006.
            Case "invalid" : loResp = CallProtected(lcToken & "x", True, True)
            ' Case Else covers "expired": a complete call whose only flaw is the token's age.
            Case Else : loResp = CallProtected(lcToken, True, True)
        End Select
        Assert.Equal(HttpStatusCode.Unauthorized, loResp.StatusCode)
        ' The code is read from error.code in the JSON body, and a missing client header and a
        ' missing customer header both give 4005.
        Assert.Equal(pcCode, JObject.Parse(loResp.Content.ReadAsStringAsync().Result)("error")("code").ToString())
    End Sub

    ''' <summary>Writes, the vendors' users and the test mail sit behind the public token too.</summary>
    <Theory>
    <InlineData("api/PMI00100/insertPackageIn")>
    <InlineData("api/bcs-oa2b2b-v1/B2BapproveDocument")>
    <InlineData("api/OSI00100/deleteProduct")>
    <InlineData("api/OSI00100/updateProduct")>
    <InlineData("api/OSM00100/getVendorUserDetail")>
    <InlineData("api/JokulCheckout/tesSendMail")>
    Public Sub Authorization_guards(pcRoute As String)
        ' No token means no Authorization, CLIENT_ID or CCUSTOMER_ID header at all, and each
        ' listed route must answer 401 to an empty JSON object.
        Assert.Equal(HttpStatusCode.Unauthorized, loApp.Post(pcRoute, New Object(), Nothing).StatusCode)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        loApp.Dispose()
    End Sub
End Class
