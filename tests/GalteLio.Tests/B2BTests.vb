Imports System.Net
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq

''' <summary>The token user and the B2B approval-document routes, through the partner API stand-in.</summary>
Public Class B2BTests
    Implements IDisposable

    Private ReadOnly loApp As New TestApp()
    Private ReadOnly loExt As New ExternalStandIn()

    Public Sub New()
        loApp.Exec("INSERT INTO BPM_PROPERTY VALUES ('P1', 'client-1', 'secret-1'), ('P2', 'client-2', NULL)")
        loExt.WriteData("clients.json", "{""client-1"":""secret-1""}")
    End Sub

    ''' <summary>What reached the stand-in, without the start's health checks.</summary>
    Private Function Sent() As List(Of JObject)
        Return loExt.Requests().Where(Function(r) r("path").ToString() <> "/_health").ToList()
    End Function

    ''' <summary>
    ''' Posts the JSON body to the application under test. The token is passed only when the route
    ''' needs one.
    ''' </summary>
    Private Function Send(pcRoute As String, pcBody As String, Optional pcToken As String = Nothing) As HttpResponseMessage
        Return loApp.Post(pcRoute, JToken.Parse(pcBody), pcToken)
    End Function

    <Fact>
    Public Sub TokenUser_answers_the_token_of_a_signed_request()
        Dim loResp = Send("api/TokenUser/getTokenUser", "{""CPROPERTY_ID"":""P1""}")
        Dim lcBody = loResp.Content.ReadAsStringAsync().Result
        Assert.True(loResp.IsSuccessStatusCode, lcBody)
        Dim loBody = JObject.Parse(lcBody)
        Assert.Equal(32, loBody("data")(0)("access_token").ToString().Length)
        Assert.Equal("Bearer", loBody("data")(0)("token_type").ToString())

        Dim loHeaders = Sent().Single()("headers")
        Assert.Equal("P1", loHeaders("x-company-id").ToString())
        Assert.Equal("client-1", loHeaders("x-client-id").ToString())
        Using loHmac As New HMACSHA256(Encoding.ASCII.GetBytes("secret-1"))
            ' The expected signature is a keyed HMAC-SHA256 over "client-1|" followed by
            ' x-timestamp in sortable form (yyyy-MM-ddTHH:mm:ss). The key is the ASCII secret. It
            ' is written as 64 lowercase hex characters, because the 32-byte hash gives two
            ' characters per byte.
            Dim laSign = loHmac.ComputeHash(Encoding.ASCII.GetBytes("client-1|" & loHeaders.Value(Of Date)("x-timestamp").ToString("s")))
            Assert.Equal(BitConverter.ToString(laSign).Replace("-", "").ToLower(), loHeaders("x-signature").ToString())
        End Using
    End Sub

    ' Each case: route, partner route, request, the partner's answer, a JSON path of the mapped answer and
    ' its value. Every answer carries a field "extra" that the result DTO lacks, which must not come back.
    <Theory>
    <InlineData("B2BgetReasons", "getReasons", "{'CPROPERTY_ID':'P1'}", "{'status':'00','data':[{'ReasonCode':'R1','extra':1}]}", "data[0].ReasonCode", """R1""")>
    <InlineData("B2BsetTokenPlayerNotif", "setTokenPlayerNotif", "{'UsrId':'U1','CoID':'P1','playerID':'pl-9'}", "{'message':'OK','data':{'Message':'saved'}}", "data.Message", """saved""")>
    <InlineData("B2BrejectDocument", "rejectDocument", "{'CoId':'P1','RefNo':'PR-1','ReasonCode':'R1'}", "{'status':'00','message':'Rejected'}", "message", """Rejected""")>
    <InlineData("B2BapproveDocument", "approveDocument", "{'CoId':'P1','RefNo':'PR-1','MNote':'ok'}", "{'data':{'Message':'approved'}}", "data.Message", """approved""")>
    <InlineData("B2BrequestTokenSakti", "requestTokenSakti", "{'CPROPERTY_ID':'P1'}", "{'status':'00','data':{'token':'s-1'}}", "data.token", """s-1""")>
    <InlineData("B2BgetApprovalDocument", "getApprovalDocument", "{'UsrId':'U1','CoId':'P1','RefNo':'PR-1'}", "{'data':{'header':{'TransactionNumber':'PR-1'}}}", "data.header.TransactionNumber", """PR-1""")>
    <InlineData("B2BgetApprovalDocuments", "getApprovalDocuments", "{'UsrId':'U1','CoID':'P1'}", "{'data':{'filter':{'CountOfFilter':2},'headers':[{'VendorID':'V1'}]}}", "data.filter.CountOfFilter", """2""")>
    <InlineData("B2BgetApprovalDocumentHistory", "getApprovalDocumentHistory", "{'CoId':'P1','RefNo':'PR-1'}", "{'data':{'summary':{'TransactionGrossAmount':'1500'}}}", "data.summary.TransactionGrossAmount", "1500.0")>
    <InlineData("B2BgetCountOfApprovalDocuments", "getCountOfApprovalDocuments", "{'UsrId':'U1','CoID':'P1'}", "{'data':{'CountOfPurchaseRequest':'3'}}", "data.CountOfPurchaseRequest", "3")>
    <InlineData("B2BgetApprovalDocumentHistories", "getApprovalDocumentHistories", "{'UsrId':'U1','CoID':'P1'}", "{'data':{'headers':[{'TransactionNumber':'PR-2'}]}}", "data.headers[0].TransactionNumber", """PR-2""")>
    Public Sub B2B_route_answers_the_partner_answer_on_its_DTO(pcRoute As String, pcPartner As String, pcRequest As String, pcAnswer As String, pcPath As String, pcValue As String)
        ' The last "}" is cut off and ",'extra':1}" is added, so each answer also gets a top-level
        ' "extra". For example, {'data':{'Message':'approved'}} becomes
        ' {'data':{'Message':'approved'},'extra':1}. The file name is built from property P1 and
        ' the partner route.
        loExt.WriteData("api/partner_P1_" & pcPartner & ".json", JObject.Parse(pcAnswer.Remove(pcAnswer.Length - 1) & ",'extra':1}").ToString())
        Dim loRequest = JObject.Parse(pcRequest)
        ' Only the approve and reject routes are sent with the application's public token. The
        ' other routes are posted without one.
        Dim loResp = Send("api/bcs-oa2b2b-v1/" & pcRoute, loRequest.ToString(), If(pcRoute = "B2BapproveDocument" OrElse pcRoute = "B2BrejectDocument", loApp.PublicToken(), Nothing))
        Dim lcBody = loResp.Content.ReadAsStringAsync().Result
        Assert.True(loResp.IsSuccessStatusCode, lcBody)
        Dim loBody = JObject.Parse(lcBody)
        ' Formatting.None keeps the quotes around strings, so "R1" is compared as "\"R1\"". Some
        ' values change type on the DTO: the partner's string '1500' comes back as the number
        ' 1500.0 and '3' as 3, while CountOfFilter 2 comes back as the string "2".
        Assert.Equal(pcValue, loBody.SelectToken(pcPath).ToString(Newtonsoft.Json.Formatting.None))
        ' The check runs over the whole body text, so "extra" must not appear anywhere, as a name
        ' or as a value.
        Assert.DoesNotContain("extra", lcBody)

        ' The token request, then the partner route with the token it answered (the stand-in refuses any other).
        Dim loSent = Sent()
        ' There are exactly two calls, in this order: the token request, then the partner route
        ' under P1.
        Assert.Equal({"/partner/token", "/partner/P1/" & pcPartner}, loSent.Select(Function(r) r("path").ToString()))
        ' A length of 32 matches the access token of the token test. The header therefore holds
        ' the bare token, since a "Bearer " prefix would make it 39.
        Assert.Equal(32, loSent(1)("headers")("Authorization").ToString().Length)
        ' Requests without CPROPERTY_ID must reach the partner body field by field with equal
        ' values, under the same case-sensitive names, such as CoID or CoId. Requests with
        ' CPROPERTY_ID send the partner no body at all.
        If loRequest("CPROPERTY_ID") Is Nothing Then
            Dim loPartnerBody = JObject.Parse(loSent(1)("body").ToString())
            Assert.All(loRequest.Properties(), Sub(p) Assert.Equal(p.Value.ToString(), loPartnerBody(p.Name)?.ToString()))
        Else
            Assert.Equal("", loSent(1)("body").ToString())
        End If
    End Sub

    <Theory>
    <InlineData("api/TokenUser/getTokenUser")>
    <InlineData("api/bcs-oa2b2b-v1/B2BgetReasons")>
    Public Sub Token_service_refusing_a_bad_signature_fails_the_job(pcRoute As String)
        loExt.WriteData("clients.json", "{""client-1"":""another-secret""}")
        Dim loResp = Send(pcRoute, "{""CPROPERTY_ID"":""P1""}")
        Assert.False(loResp.IsSuccessStatusCode)
        Assert.Contains("invalid_signature", loResp.Content.ReadAsStringAsync().Result)
        ' The failing token request stops the job, so the partner route is never called.
        Assert.Equal("/partner/token", Sent().Single()("path").ToString())
    End Sub

    ' P9 has no row: the job answers an empty result. P2 has no secret key: signing fails. Neither calls out.
    <Theory>
    <InlineData("api/TokenUser/getTokenUser", "P9", "{""data"":[]}")>
    <InlineData("api/bcs-oa2b2b-v1/B2BgetReasons", "P9", "{""status"":null,""message"":null,""data"":[]}")>
    <InlineData("api/TokenUser/getTokenUser", "P2", Nothing)>
    Public Sub Property_without_a_client_secret_sends_nothing(pcRoute As String, pcProperty As String, pcAnswer As String)
        Dim loResp = Send(pcRoute, "{""CPROPERTY_ID"":""" & pcProperty & """}")
        ' A success status is expected exactly when an answer is given. The P2 case, with no
        ' answer, must fail. The empty answer differs by route: TokenUser gives only "data", and
        ' the B2B route also gives null status and message.
        Assert.Equal(pcAnswer IsNot Nothing, loResp.IsSuccessStatusCode)
        If pcAnswer IsNot Nothing Then Assert.Equal(pcAnswer, loResp.Content.ReadAsStringAsync().Result)
        Assert.Empty(Sent())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        loExt.Dispose()
        loApp.Dispose()
    End Sub
End Class
