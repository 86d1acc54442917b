Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Http
Imports GalteLio.Controllers.CommonCLS
Imports GalteLio.Controllers.CommonConstantValue
Imports Newtonsoft.Json
Imports R_Common
Imports R_Front_WebAPI

Namespace Controllers
    ''' <summary>
    ''' Exposes POST actions that each relay one request to an external B2B service in two hops. The
    ''' first hop is a signed token request; the second is the real call, authorised with the token
    ''' that comes back. Every action keeps the same order: look up client credentials for a
    ''' property, sign a timestamp, fetch a token, then call the configured route. No state is
    ''' shared between requests; each call builds its own header lists and its own CommonCLS. The
    ''' prefix joins each action's Route attribute, so changing it moves every endpoint at once.
    ''' </summary>
    <RoutePrefix("api/bcs-oa2b2b-v1")>
    Public Class B2BController
        Inherits ApiController

#Region "B2B"

        ''' <summary>
        ''' Fetches reasons from the external service. This is one of two actions that pass the
        ''' incoming DTO straight to the credential lookup and send an empty body. Because of
        ''' OverrideAuthorization, authorization filters declared at controller or global level are
        ''' not applied to this action.
        ''' </summary>
        <HttpPost>
        <Route("B2BgetReasons")>
        <OverrideAuthorization>
        Public Function B2BgetReasons(<FromBody> poParam As getClientSecretDTO) As B2BgetReasonsResultDTO
            ' Exceptions from any step are collected here instead of escaping the Try. The call to
            ' ThrowExceptionIfErrors after the block decides what reaches the client.
            Dim loEx As New R_Exception

            ' The result is created up front. If the credential lookup or the token hop yields
            ' Nothing, this empty DTO is returned with default field values rather than Nothing.
            Dim leResult As New B2BgetReasonsResultDTO
            ' Holds only the Authorization header for the second hop. It is kept apart from
            ' loListHeader so the signing headers are not sent on the business call.
            Dim lcToken As New List(Of R_Common.R_NameValue)
            Dim loGetClientSecret As New getClientSecretResultDTO

            Dim lcRoute As String = ""
            Dim loListTokenHeader As New getTokenUserResultDTO
            Dim loListHeader As New List(Of R_Common.R_NameValue)

            Dim lcCURL As String = ""
            Dim lcCoid As String = ""

            Try
                Dim CommonCLS As New CommonCLS()
                ' The request body itself is the lookup key here. Most other actions build a fresh
                ' getClientSecretDTO that carries only the property ID.
                loGetClientSecret = CommonCLS.getClientSecret(poParam)

                ' If no credentials are found, no outbound request is made at all, and the empty
                ' leResult is returned without an error.
                If loGetClientSecret IsNot Nothing Then
                    ' The four headers for the token hop are added in this order: company id,
                    ' client id, timestamp and signature. Only the timestamp and signature change
                    ' from call to call.
                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-company-id",
                        .Value = loGetClientSecret.CPROPERTY_ID
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-client-id",
                        .Value = loGetClientSecret.CCLIENT_ID
                    })

                    ' The "s" format is the sortable pattern yyyy-MM-ddTHH:mm:ss. It has whole
                    ' seconds and no zone suffix, even though the value is UTC. It is computed
                    ' once so that the signed message and the x-timestamp header carry exactly the
                    ' same text.
                    Dim lcTimeStamp As String = DateTime.UtcNow.ToString("s")

                    ' The signed message is the client id, a pipe, then the timestamp. For
                    ' example, client id "abc" gives "abc|" followed by the timestamp string. The
                    ' receiver can only verify it if it rebuilds the same string, so the order and
                    ' separator must not change independently of it.
                    Dim lcSign As String = Create_HMACSHA256_Sign(loGetClientSecret.CSECRET_KEY, loGetClientSecret.CCLIENT_ID & "|" & lcTimeStamp)

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-timestamp",
                        .Value = lcTimeStamp
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-signature",
                        .Value = lcSign
                    })

                    ' AppSettings returns Nothing for a missing key, and calling ToString on it
                    ' throws a NullReferenceException. That exception is caught below, so a
                    ' missing setting surfaces through loEx rather than as a silent default.
                    lcCURL = System.Configuration.ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()

                    lcRoute = System.Configuration.ConfigurationManager.AppSettings("CURL_GET_REASONS").ToString()
                    ' The base for the second hop is CURL_ROOT with the upper-cased property ID
                    ' appended. For example, property "ab12" becomes the root followed by "AB12".
                    ' The token hop uses lcCURL instead, so the two hops can point at different
                    ' hosts.
                    lcCoid = System.Configuration.ConfigurationManager.AppSettings("CURL_ROOT").ToString() & loGetClientSecret.CPROPERTY_ID.ToUpper()

                    ' This is the token hop: a POST to the CURL_REQUEST_TOKEN route relative to
                    ' lcCURL, carrying the four signed headers and an empty body.
                    loListTokenHeader = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString(), E_APIMethod.Post, loListHeader, "", False, lcCURL)

                    ' A Nothing response ends the action quietly, and the empty leResult is
                    ' returned.
                    If loListTokenHeader IsNot Nothing Then
                        ' Only the first element of data is used. If data is empty, FirstOrDefault
                        ' gives Nothing and reading access_token throws. If data is Nothing, the
                        ' LINQ call throws. Both are caught below. The token is sent exactly as
                        ' received, with no scheme prefix added here.
                        lcToken.Add(New R_Common.R_NameValue() With {
                            .Name = "Authorization",
                            .Value = loListTokenHeader.data.FirstOrDefault().access_token
                        })

                        ' The business call carries only the Authorization header and no body. Its
                        ' deserialized response replaces the empty default result.
                        leResult = R_APIUtility.R_APIRequestObject(Of B2BgetReasonsResultDTO)(lcRoute, E_APIMethod.Post, lcToken, "", False, lcCoid)
                    End If
                End If

            Catch ex As Exception
                ' The original exception is kept inside R_Exception, so its message and type
                ' travel with it to ThrowExceptionIfErrors.
                loEx.Add(ex)
            End Try

            ' This runs after the Try rather than inside it, so that a failure at any step, from
            ' config lookup to deserialization, is reported the same way.
            loEx.ThrowExceptionIfErrors()

            Return leResult
        End Function

        ''' <summary>
        ''' Forwards the caller's DTO as JSON to the player-notification route. The property used
        ''' for the credential lookup comes from the DTO's CoID field.
        ''' </summary>
        <HttpPost>
        <Route("B2BsetTokenPlayerNotif")>
        <OverrideAuthorization>
        Public Function B2BsetTokenPlayerNotif(<FromBody> poParam As B2BsetTokenPlayerNotifDTO) As B2BgetPublicResultDTO
            ' Collects failures from every step so they are raised together after the Try.
            Dim loEx As New R_Exception

            ' Stays as an empty B2BgetPublicResultDTO when either the lookup or the token hop
            ' returns Nothing.
            Dim leResult As New B2BgetPublicResultDTO
            Dim lcToken As New List(Of R_Common.R_NameValue)
            Dim loGetClientSecret As New getClientSecretResultDTO

            Dim lcRoute As String = ""
            Dim lcJson As String = ""

            Dim loListTokenHeader As New getTokenUserResultDTO
            Dim loListHeader As New List(Of R_Common.R_NameValue)

            Dim lcCURL As String = ""
            Dim lcCoid As String = ""

            Try
                Dim CommonCLS As New CommonCLS()
                Dim loGetClientSecretParam As New getClientSecretDTO
                ' Only CPROPERTY_ID is set, so the lookup is keyed by property alone. If the body
                ' is missing and poParam is Nothing, this line throws, and the error is caught
                ' below.
                loGetClientSecretParam.CPROPERTY_ID = poParam.CoID

                ' The CommonCLS instance is local to this call, so concurrent requests do not
                ' share it.
                loGetClientSecret = CommonCLS.getClientSecret(loGetClientSecretParam)

                If loGetClientSecret IsNot Nothing Then
                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-company-id",
                        .Value = loGetClientSecret.CPROPERTY_ID
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-client-id",
                        .Value = loGetClientSecret.CCLIENT_ID
                    })

                    ' Each request signs its own fresh timestamp. Header values are never reused
                    ' between calls.
                    Dim lcTimeStamp As String = DateTime.UtcNow.ToString("s")

                    ' Uses the same "client id|timestamp" message shape as every other action, so
                    ' the receiver can check all of them the same way.
                    Dim lcSign As String = Create_HMACSHA256_Sign(loGetClientSecret.CSECRET_KEY, loGetClientSecret.CCLIENT_ID & "|" & lcTimeStamp)

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-timestamp",
                        .Value = lcTimeStamp
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-signature",
                        .Value = lcSign
                    })

                    lcCURL = System.Configuration.ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()

                    ' The whole incoming DTO, CoID included, becomes the body. Newtonsoft's
                    ' default settings are used, so property names keep their declared casing and
                    ' null members are written as null.
                    lcJson = JsonConvert.SerializeObject(poParam)

                    ' The route key is specific to this action. The base address still comes from
                    ' lcCoid.
                    lcRoute = System.Configuration.ConfigurationManager.AppSettings("CURL_TOKEN_PLAYER_NOTIF").ToString()
                    lcCoid = System.Configuration.ConfigurationManager.AppSettings("CURL_ROOT").ToString() & loGetClientSecret.CPROPERTY_ID.ToUpper()

                    ' The token is requested again on every call; nothing here caches it between
                    ' requests.
                    loListTokenHeader = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString(), E_APIMethod.Post, loListHeader, "", False, lcCURL)

                    If loListTokenHeader IsNot Nothing Then
                        ' Reading access_token from an empty data list throws, which turns into
                        ' the error raised after the Try.
                        lcToken.Add(New R_Common.R_NameValue() With {
                            .Name = "Authorization",
                            .Value = loListTokenHeader.data.FirstOrDefault().access_token
                        })

                        ' Unlike the reasons call, the serialized DTO is sent as the body of the
                        ' second hop.
                        leResult = R_APIUtility.R_APIRequestObject(Of B2BgetPublicResultDTO)(lcRoute, E_APIMethod.Post, lcToken, lcJson, False, lcCoid)
                    End If
                End If

            Catch ex As Exception
                ' Any failure, including a missing AppSettings key or an empty token list, ends up
                ' here.
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return leResult
        End Function

        ''' <summary>
        ''' Forwards a reject-document request. This action has no OverrideAuthorization attribute,
        ''' so any authorization filters configured on the controller or globally do apply to it,
        ''' unlike most actions here.
        ''' </summary>
        <HttpPost>
        <Route("B2BrejectDocument")>
        Public Function B2BrejectDocument(<FromBody> poParam As B2BrejectDocumentDTO) As B2BgetPublicResultDTO
            ' Gathers exceptions for the single throw after the Try block.
            Dim loEx As New R_Exception

            ' Returned empty if credentials or the token are not obtained.
            Dim leResult As New B2BgetPublicResultDTO
            Dim lcToken As New List(Of R_Common.R_NameValue)
            Dim loGetClientSecret As New getClientSecretResultDTO

            Dim lcRoute As String = ""
            Dim lcJson As String = ""

            Dim loListTokenHeader As New getTokenUserResultDTO
            Dim loListHeader As New List(Of R_Common.R_NameValue)

            Dim lcCURL As String = ""
            Dim lcCoid As String = ""

            Try
                Dim CommonCLS As New CommonCLS()
                Dim loGetClientSecretParam As New getClientSecretDTO
                ' This DTO names the field CoId, while others use CoID. Only the value matters
                ' once it is copied into CPROPERTY_ID.
                loGetClientSecretParam.CPROPERTY_ID = poParam.CoId

                ' A Nothing result skips both outbound calls without raising an error.
                loGetClientSecret = CommonCLS.getClientSecret(loGetClientSecretParam)

                If loGetClientSecret IsNot Nothing Then
                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-company-id",
                        .Value = loGetClientSecret.CPROPERTY_ID
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-client-id",
                        .Value = loGetClientSecret.CCLIENT_ID
                    })

                    ' Captured once and reused for both the signature and its header, so the two
                    ' can never differ by a second.
                    Dim lcTimeStamp As String = DateTime.UtcNow.ToString("s")

                    ' The key comes from the lookup result, so each property signs with its own
                    ' secret.
                    Dim lcSign As String = Create_HMACSHA256_Sign(loGetClientSecret.CSECRET_KEY, loGetClientSecret.CCLIENT_ID & "|" & lcTimeStamp)

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-timestamp",
                        .Value = lcTimeStamp
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-signature",
                        .Value = lcSign
                    })

                    ' Base address for the token hop only.
                    lcCURL = System.Configuration.ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()

                    ' The body is serialized before any outbound call. A serialization failure
                    ' therefore stops the action before the token is requested.
                    lcJson = JsonConvert.SerializeObject(poParam)

                    ' Reads the CURL_REJECT_DOCUMENT route. A missing key throws at ToString and
                    ' is caught.
                    lcRoute = System.Configuration.ConfigurationManager.AppSettings("CURL_REJECT_DOCUMENT").ToString()
                    ' The upper-cased property ID is appended, so lookups with lower- or
                    ' mixed-case IDs still build the same base.
                    lcCoid = System.Configuration.ConfigurationManager.AppSettings("CURL_ROOT").ToString() & loGetClientSecret.CPROPERTY_ID.ToUpper()

                    ' The signed headers are used here and nowhere else.
                    loListTokenHeader = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString(), E_APIMethod.Post, loListHeader, "", False, lcCURL)

                    If loListTokenHeader IsNot Nothing Then
                        ' Only the first token entry is read. Any further entries in data are
                        ' ignored.
                        lcToken.Add(New R_Common.R_NameValue() With {
                            .Name = "Authorization",
                            .Value = loListTokenHeader.data.FirstOrDefault().access_token
                        })

                        ' The response is deserialized as B2BgetPublicResultDTO, the same type the
                        ' approve and notification actions return.
                        leResult = R_APIUtility.R_APIRequestObject(Of B2BgetPublicResultDTO)(lcRoute, E_APIMethod.Post, lcToken, lcJson, False, lcCoid)
                    End If
                End If

            Catch ex As Exception
                ' Keeps the exception for ThrowExceptionIfErrors instead of returning a partial
                ' result.
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return leResult
        End Function

        ''' <summary>
        ''' Forwards an approve-document request. Like reject, it has no OverrideAuthorization, so
        ''' authorization filters from outer levels apply.
        ''' </summary>
        <HttpPost>
        <Route("B2BapproveDocument")>
        Public Function B2BapproveDocument(<FromBody> poParam As B2BapproveDocumentDTO) As B2BgetPublicResultDTO
            ' Exceptions from every step are held here until after the Try.
            Dim loEx As New R_Exception

            ' Default result returned when no credentials or token are found.
            Dim leResult As New B2BgetPublicResultDTO
            Dim lcToken As New List(Of R_Common.R_NameValue)
            Dim loGetClientSecret As New getClientSecretResultDTO

            Dim lcRoute As String = ""
            Dim lcJson As String = ""

            Dim loListTokenHeader As New getTokenUserResultDTO
            Dim loListHeader As New List(Of R_Common.R_NameValue)

            Dim lcCURL As String = ""
            Dim lcCoid As String = ""

            Try
                Dim CommonCLS As New CommonCLS()
                Dim loGetClientSecretParam As New getClientSecretDTO
                ' Copies the property ID from the request body into a fresh lookup DTO.
                loGetClientSecretParam.CPROPERTY_ID = poParam.CoId

                ' Each call performs its own credential lookup. Nothing is reused from earlier
                ' requests.
                loGetClientSecret = CommonCLS.getClientSecret(loGetClientSecretParam)

                If loGetClientSecret IsNot Nothing Then
                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-company-id",
                        .Value = loGetClientSecret.CPROPERTY_ID
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-client-id",
                        .Value = loGetClientSecret.CCLIENT_ID
                    })

                    ' UTC is used so the timestamp does not depend on the server's local time
                    ' zone.
                    Dim lcTimeStamp As String = DateTime.UtcNow.ToString("s")

                    ' Produces a 64-character lower-case hex signature of "client id|timestamp".
                    Dim lcSign As String = Create_HMACSHA256_Sign(loGetClientSecret.CSECRET_KEY, loGetClientSecret.CCLIENT_ID & "|" & lcTimeStamp)

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-timestamp",
                        .Value = lcTimeStamp
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-signature",
                        .Value = lcSign
                    })

                    lcCURL = System.Configuration.ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()

                    ' The approval payload is sent unchanged as JSON, CoId included.
                    lcJson = JsonConvert.SerializeObject(poParam)

                    ' Reads the CURL_APPROVE_DOCUMENT route key.
                    lcRoute = System.Configuration.ConfigurationManager.AppSettings("CURL_APPROVE_DOCUMENT").ToString()
                    lcCoid = System.Configuration.ConfigurationManager.AppSettings("CURL_ROOT").ToString() & loGetClientSecret.CPROPERTY_ID.ToUpper()

                    ' The token hop is identical to the other actions; only the second hop
                    ' differs.
                    loListTokenHeader = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString(), E_APIMethod.Post, loListHeader, "", False, lcCURL)

                    If loListTokenHeader IsNot Nothing Then
                        ' If data holds no entries, this throws and no approval request is sent.
                        lcToken.Add(New R_Common.R_NameValue() With {
                            .Name = "Authorization",
                            .Value = loListTokenHeader.data.FirstOrDefault().access_token
                        })

                        ' Posts the approval JSON with the token, and returns whatever result
                        ' comes back.
                        leResult = R_APIUtility.R_APIRequestObject(Of B2BgetPublicResultDTO)(lcRoute, E_APIMethod.Post, lcToken, lcJson, False, lcCoid)
                    End If
                End If

            Catch ex As Exception
                ' Adds the failure to loEx; it is raised after the Try completes.
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return leResult
        End Function

        ''' <summary>
        ''' Requests a separate token from the external service and returns it to the caller. The
        ''' first-hop token only authorises this call. Like the reasons action, it passes the body
        ''' straight to the credential lookup and sends no body onward.
        ''' </summary>
        <HttpPost>
        <Route("B2BrequestTokenSakti")>
        <OverrideAuthorization>
        Public Function B2BrequestTokenSakti(<FromBody> poParam As getClientSecretDTO) As B2BrequestTokenSaktiResultDTO
            ' Collects exceptions so they are raised once, after the Try.
            Dim loEx As New R_Exception

            ' Stays empty when the lookup or token hop returns Nothing.
            Dim leResult As New B2BrequestTokenSaktiResultDTO
            Dim lcToken As New List(Of R_Common.R_NameValue)
            Dim loGetClientSecret As New getClientSecretResultDTO

            Dim lcRoute As String = ""
            Dim loListTokenHeader As New getTokenUserResultDTO
            Dim loListHeader As New List(Of R_Common.R_NameValue)

            Dim lcCURL As String = ""
            Dim lcCoid As String = ""

            Try
                Dim CommonCLS As New CommonCLS()
                ' The incoming DTO is used directly as the lookup key, as in the reasons action.
                loGetClientSecret = CommonCLS.getClientSecret(poParam)

                If loGetClientSecret IsNot Nothing Then
                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-company-id",
                        .Value = loGetClientSecret.CPROPERTY_ID
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-client-id",
                        .Value = loGetClientSecret.CCLIENT_ID
                    })

                    ' The timestamp is taken just before signing, so the signature and header
                    ' reflect the same moment.
                    Dim lcTimeStamp As String = DateTime.UtcNow.ToString("s")

                    Dim lcSign As String = Create_HMACSHA256_Sign(loGetClientSecret.CSECRET_KEY, loGetClientSecret.CCLIENT_ID & "|" & lcTimeStamp)

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-timestamp",
                        .Value = lcTimeStamp
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-signature",
                        .Value = lcSign
                    })

                    lcCURL = System.Configuration.ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()

                    ' Reads the CURL_REQUEST_TOKEN_SAKTI route key, which differs from the
                    ' CURL_REQUEST_TOKEN key used by the first hop.
                    lcRoute = System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN_SAKTI").ToString()
                    lcCoid = System.Configuration.ConfigurationManager.AppSettings("CURL_ROOT").ToString() & loGetClientSecret.CPROPERTY_ID.ToUpper()

                    ' First hop, signed with the property's client secret.
                    loListTokenHeader = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString(), E_APIMethod.Post, loListHeader, "", False, lcCURL)

                    If loListTokenHeader IsNot Nothing Then
                        ' The first-hop token is placed in Authorization for the second request
                        ' only. It is not returned to the caller.
                        lcToken.Add(New R_Common.R_NameValue() With {
                            .Name = "Authorization",
                            .Value = loListTokenHeader.data.FirstOrDefault().access_token
                        })

                        ' Sends an empty body. The returned DTO is what this action hands back.
                        leResult = R_APIUtility.R_APIRequestObject(Of B2BrequestTokenSaktiResultDTO)(lcRoute, E_APIMethod.Post, lcToken, "", False, lcCoid)
                    End If
                End If

            Catch ex As Exception
                ' Records the failure for the later ThrowExceptionIfErrors call.
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return leResult
        End Function

        ''' <summary>
        ''' Retrieves a single approval document. The caller's filter DTO is forwarded as JSON after
        ''' the usual credential, signature and token steps.
        ''' </summary>
        <HttpPost>
        <Route("B2BgetApprovalDocument")>
        <OverrideAuthorization>
        Public Function B2BgetApprovalDocument(<FromBody> poParam As B2BgetApprovalDocumentDTO) As B2BgetApprovalDocumentResultDTO
            ' Exceptions are collected here and raised after the Try.
            Dim loEx As New R_Exception

            ' Returned unchanged if no credentials or token are available.
            Dim leResult As New B2BgetApprovalDocumentResultDTO
            Dim lcToken As New List(Of R_Common.R_NameValue)
            Dim loGetClientSecret As New getClientSecretResultDTO

            Dim lcRoute As String = ""
            Dim lcJson As String = ""

            Dim loListTokenHeader As New getTokenUserResultDTO
            Dim loListHeader As New List(Of R_Common.R_NameValue)

            Dim lcCURL As String = ""
            Dim lcCoid As String = ""

            Try
                Dim CommonCLS As New CommonCLS()
                Dim loGetClientSecretParam As New getClientSecretDTO
                ' The lookup DTO carries only the property ID taken from CoId.
                loGetClientSecretParam.CPROPERTY_ID = poParam.CoId

                loGetClientSecret = CommonCLS.getClientSecret(loGetClientSecretParam)

                If loGetClientSecret IsNot Nothing Then
                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-company-id",
                        .Value = loGetClientSecret.CPROPERTY_ID
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-client-id",
                        .Value = loGetClientSecret.CCLIENT_ID
                    })

                    ' Shares one timestamp value between the signature and the x-timestamp header.
                    Dim lcTimeStamp As String = DateTime.UtcNow.ToString("s")

                    Dim lcSign As String = Create_HMACSHA256_Sign(loGetClientSecret.CSECRET_KEY, loGetClientSecret.CCLIENT_ID & "|" & lcTimeStamp)

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-timestamp",
                        .Value = lcTimeStamp
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-signature",
                        .Value = lcSign
                    })

                    lcCURL = System.Configuration.ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()

                    ' Serializes the full request DTO for the second hop.
                    lcJson = JsonConvert.SerializeObject(poParam)

                    ' Reads the CURL_GET_APPROVAL_DOCUMENT route key.
                    lcRoute = System.Configuration.ConfigurationManager.AppSettings("CURL_GET_APPROVAL_DOCUMENT").ToString()
                    lcCoid = System.Configuration.ConfigurationManager.AppSettings("CURL_ROOT").ToString() & loGetClientSecret.CPROPERTY_ID.ToUpper()

                    ' Token hop with the four signed headers and no body.
                    loListTokenHeader = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString(), E_APIMethod.Post, loListHeader, "", False, lcCURL)

                    If loListTokenHeader IsNot Nothing Then
                        ' Only the first token in data is used. An empty list throws and is
                        ' caught.
                        lcToken.Add(New R_Common.R_NameValue() With {
                            .Name = "Authorization",
                            .Value = loListTokenHeader.data.FirstOrDefault().access_token
                        })

                        ' The response is deserialized into B2BgetApprovalDocumentResultDTO and
                        ' returned.
                        leResult = R_APIUtility.R_APIRequestObject(Of B2BgetApprovalDocumentResultDTO)(lcRoute, E_APIMethod.Post, lcToken, lcJson, False, lcCoid)

                    End If
                End If

            Catch ex As Exception
                ' Keeps the exception so it reaches the client through R_Exception.
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return leResult
        End Function

        ''' <summary>
        ''' Retrieves a list of approval documents. The request DTO's CoID selects the credentials,
        ''' and the whole DTO is forwarded as the body.
        ''' </summary>
        <HttpPost>
        <Route("B2BgetApprovalDocuments")>
        <OverrideAuthorization>
        Public Function B2BgetApprovalDocuments(<FromBody> poParam As B2BgetApprovalDocumentsDTO) As B2BgetApprovalDocumentsResultDTO
            ' Gathers failures from every step into one exception holder.
            Dim loEx As New R_Exception

            ' An empty list result is returned if the outbound calls are skipped.
            Dim leResult As New B2BgetApprovalDocumentsResultDTO
            Dim lcToken As New List(Of R_Common.R_NameValue)
            Dim loGetClientSecret As New getClientSecretResultDTO

            Dim lcRoute As String = ""
            Dim lcJson As String = ""

            Dim loListTokenHeader As New getTokenUserResultDTO
            Dim loListHeader As New List(Of R_Common.R_NameValue)

            Dim lcCURL As String = ""
            Dim lcCoid As String = ""

            Try
                Dim CommonCLS As New CommonCLS()
                Dim loGetClientSecretParam As New getClientSecretDTO
                ' This DTO spells the field CoID. The value becomes the lookup's CPROPERTY_ID.
                loGetClientSecretParam.CPROPERTY_ID = poParam.CoID

                loGetClientSecret = CommonCLS.getClientSecret(loGetClientSecretParam)

                If loGetClientSecret IsNot Nothing Then
                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-company-id",
                        .Value = loGetClientSecret.CPROPERTY_ID
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-client-id",
                        .Value = loGetClientSecret.CCLIENT_ID
                    })

                    ' The format has second precision, so two requests in the same second sign
                    ' identical messages.
                    Dim lcTimeStamp As String = DateTime.UtcNow.ToString("s")

                    Dim lcSign As String = Create_HMACSHA256_Sign(loGetClientSecret.CSECRET_KEY, loGetClientSecret.CCLIENT_ID & "|" & lcTimeStamp)

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-timestamp",
                        .Value = lcTimeStamp
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-signature",
                        .Value = lcSign
                    })

                    lcCURL = System.Configuration.ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()

                    ' The full DTO, including any filter fields, goes to the external list route.
                    lcJson = JsonConvert.SerializeObject(poParam)

                    ' Reads the CURL_GET_APPROVAL_DOCUMENTS route key; note the plural, distinct
                    ' from the single-document key.
                    lcRoute = System.Configuration.ConfigurationManager.AppSettings("CURL_GET_APPROVAL_DOCUMENTS").ToString()
                    lcCoid = System.Configuration.ConfigurationManager.AppSettings("CURL_ROOT").ToString() & loGetClientSecret.CPROPERTY_ID.ToUpper()

                    ' The token hop is repeated for each list request.
                    loListTokenHeader = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString(), E_APIMethod.Post, loListHeader, "", False, lcCURL)

                    If loListTokenHeader IsNot Nothing Then
                        ' An empty data list in the token response makes this line throw.
                        lcToken.Add(New R_Common.R_NameValue() With {
                            .Name = "Authorization",
                            .Value = loListTokenHeader.data.FirstOrDefault().access_token
                        })

                        ' Posts the filters with the token, and deserializes the list result.
                        leResult = R_APIUtility.R_APIRequestObject(Of B2BgetApprovalDocumentsResultDTO)(lcRoute, E_APIMethod.Post, lcToken, lcJson, False, lcCoid)
                    End If
                End If

            Catch ex As Exception
                ' Stores the exception for the throw after the Try.
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return leResult
        End Function

        ''' <summary>
        ''' Retrieves the approval history of a document by forwarding the request DTO. Credentials
        ''' are looked up from its CoId.
        ''' </summary>
        <HttpPost>
        <Route("B2BgetApprovalDocumentHistory")>
        <OverrideAuthorization>
        Public Function B2BgetApprovalDocumentHistory(<FromBody> poParam As B2BgetApprovalDocumentHistoryDTO) As B2BgetApprovalDocumentHistoryResultDTO
            ' Failures are held here and raised once the Try block ends.
            Dim loEx As New R_Exception

            ' An empty history DTO is returned when credentials or the token are missing.
            Dim leResult As New B2BgetApprovalDocumentHistoryResultDTO
            Dim lcToken As New List(Of R_Common.R_NameValue)
            Dim loGetClientSecret As New getClientSecretResultDTO

            Dim lcRoute As String = ""
            Dim lcJson As String = ""

            Dim loListTokenHeader As New getTokenUserResultDTO
            Dim loListHeader As New List(Of R_Common.R_NameValue)

            Dim lcCURL As String = ""
            Dim lcCoid As String = ""

            Try
                Dim CommonCLS As New CommonCLS()
                Dim loGetClientSecretParam As New getClientSecretDTO
                ' Only the property ID is copied into the lookup DTO.
                loGetClientSecretParam.CPROPERTY_ID = poParam.CoId

                loGetClientSecret = CommonCLS.getClientSecret(loGetClientSecretParam)

                If loGetClientSecret IsNot Nothing Then
                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-company-id",
                        .Value = loGetClientSecret.CPROPERTY_ID
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-client-id",
                        .Value = loGetClientSecret.CCLIENT_ID
                    })

                    ' One UTC timestamp per request, shared by the signature and its header.
                    Dim lcTimeStamp As String = DateTime.UtcNow.ToString("s")

                    Dim lcSign As String = Create_HMACSHA256_Sign(loGetClientSecret.CSECRET_KEY, loGetClientSecret.CCLIENT_ID & "|" & lcTimeStamp)

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-timestamp",
                        .Value = lcTimeStamp
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-signature",
                        .Value = lcSign
                    })

                    lcCURL = System.Configuration.ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()

                    ' The history request is serialized whole, with Newtonsoft defaults.
                    lcJson = JsonConvert.SerializeObject(poParam)

                    ' Reads the CURL_GET_APPROVAL_DOCUMENT_HISTORY route key.
                    lcRoute = System.Configuration.ConfigurationManager.AppSettings("CURL_GET_APPROVAL_DOCUMENT_HISTORY").ToString()
                    lcCoid = System.Configuration.ConfigurationManager.AppSettings("CURL_ROOT").ToString() & loGetClientSecret.CPROPERTY_ID.ToUpper()

                    ' Signed token hop against lcCURL.
                    loListTokenHeader = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString(), E_APIMethod.Post, loListHeader, "", False, lcCURL)

                    If loListTokenHeader IsNot Nothing Then
                        ' The Authorization value is the raw access_token of the first data entry.
                        lcToken.Add(New R_Common.R_NameValue() With {
                            .Name = "Authorization",
                            .Value = loListTokenHeader.data.FirstOrDefault().access_token
                        })

                        ' The response is deserialized into
                        ' B2BgetApprovalDocumentHistoryResultDTO.
                        leResult = R_APIUtility.R_APIRequestObject(Of B2BgetApprovalDocumentHistoryResultDTO)(lcRoute, E_APIMethod.Post, lcToken, lcJson, False, lcCoid)
                    End If
                End If

            Catch ex As Exception
                ' Catches every exception type, so none escapes before ThrowExceptionIfErrors.
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return leResult
        End Function

        ''' <summary>
        ''' Asks the external service for a count of approval documents. The caller's DTO is
        ''' forwarded as JSON after credential lookup by CoID.
        ''' </summary>
        <HttpPost>
        <Route("B2BgetCountOfApprovalDocuments")>
        <OverrideAuthorization>
        Public Function B2BgetCountOfApprovalDocuments(<FromBody> poParam As B2BgetCountOfApprovalDocumentsDTO) As B2BgetCountOfApprovalDocumentsResultDTO
            ' Exceptions from every step are collected for a single throw.
            Dim loEx As New R_Exception

            ' The count DTO keeps its defaults if no outbound call is made.
            Dim leResult As New B2BgetCountOfApprovalDocumentsResultDTO
            Dim lcToken As New List(Of R_Common.R_NameValue)
            Dim loGetClientSecret As New getClientSecretResultDTO

            Dim lcRoute As String = ""
            Dim lcJson As String = ""

            Dim loListTokenHeader As New getTokenUserResultDTO
            Dim loListHeader As New List(Of R_Common.R_NameValue)

            Dim lcCURL As String = ""
            Dim lcCoid As String = ""

            Try
                Dim CommonCLS As New CommonCLS()
                Dim loGetClientSecretParam As New getClientSecretDTO
                ' Copies CoID into the lookup DTO's property ID.
                loGetClientSecretParam.CPROPERTY_ID = poParam.CoID

                loGetClientSecret = CommonCLS.getClientSecret(loGetClientSecretParam)

                If loGetClientSecret IsNot Nothing Then
                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-company-id",
                        .Value = loGetClientSecret.CPROPERTY_ID
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-client-id",
                        .Value = loGetClientSecret.CCLIENT_ID
                    })

                    ' The same timestamp string is used for both signing and the header.
                    Dim lcTimeStamp As String = DateTime.UtcNow.ToString("s")

                    Dim lcSign As String = Create_HMACSHA256_Sign(loGetClientSecret.CSECRET_KEY, loGetClientSecret.CCLIENT_ID & "|" & lcTimeStamp)

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-timestamp",
                        .Value = lcTimeStamp
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-signature",
                        .Value = lcSign
                    })

                    lcCURL = System.Configuration.ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()

                    ' The count criteria travel as the JSON body.
                    lcJson = JsonConvert.SerializeObject(poParam)

                    ' Reads the CURL_GET_COUNT_OF_APPROVAL_DOCUMENTS route key.
                    lcRoute = System.Configuration.ConfigurationManager.AppSettings("CURL_GET_COUNT_OF_APPROVAL_DOCUMENTS").ToString()
                    lcCoid = System.Configuration.ConfigurationManager.AppSettings("CURL_ROOT").ToString() & loGetClientSecret.CPROPERTY_ID.ToUpper()

                    ' Fetches a fresh token with the signed headers.
                    loListTokenHeader = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString(), E_APIMethod.Post, loListHeader, "", False, lcCURL)

                    If loListTokenHeader IsNot Nothing Then
                        ' Throws if the token response's data list is empty, which ends the action
                        ' with an error.
                        lcToken.Add(New R_Common.R_NameValue() With {
                            .Name = "Authorization",
                            .Value = loListTokenHeader.data.FirstOrDefault().access_token
                        })

                        ' The deserialized count result replaces the default DTO.
                        leResult = R_APIUtility.R_APIRequestObject(Of B2BgetCountOfApprovalDocumentsResultDTO)(lcRoute, E_APIMethod.Post, lcToken, lcJson, False, lcCoid)
                    End If
                End If

            Catch ex As Exception
                ' Passes the failure to loEx for the throw after the Try.
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return leResult
        End Function

        ''' <summary>
        ''' Retrieves approval histories for several documents. The request DTO's CoID picks the
        ''' credentials, and the DTO is forwarded as the body.
        ''' </summary>
        <HttpPost>
        <Route("B2BgetApprovalDocumentHistories")>
        <OverrideAuthorization>
        Public Function B2BgetApprovalDocumentHistories(<FromBody> poParam As B2BgetApprovalDocumentHistoriesDTO) As B2BgetApprovalDocumentHistoriesResultDTO
            ' Holds exceptions until after the Try block.
            Dim loEx As New R_Exception

            ' Empty result returned when no credentials or token are found.
            Dim leResult As New B2BgetApprovalDocumentHistoriesResultDTO
            Dim lcToken As New List(Of R_Common.R_NameValue)
            Dim loGetClientSecret As New getClientSecretResultDTO

            Dim lcRoute As String = ""
            Dim lcJson As String = ""

            Dim loListTokenHeader As New getTokenUserResultDTO
            Dim loListHeader As New List(Of R_Common.R_NameValue)

            Dim lcCURL As String = ""
            Dim lcCoid As String = ""

            Try
                Dim CommonCLS As New CommonCLS()
                Dim loGetClientSecretParam As New getClientSecretDTO
                ' Lookup by property ID taken from CoID.
                loGetClientSecretParam.CPROPERTY_ID = poParam.CoID

                loGetClientSecret = CommonCLS.getClientSecret(loGetClientSecretParam)

                If loGetClientSecret IsNot Nothing Then
                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-company-id",
                        .Value = loGetClientSecret.CPROPERTY_ID
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-client-id",
                        .Value = loGetClientSecret.CCLIENT_ID
                    })

                    ' The timestamp is generated right before signing so both headers agree.
                    Dim lcTimeStamp As String = DateTime.UtcNow.ToString("s")

                    Dim lcSign As String = Create_HMACSHA256_Sign(loGetClientSecret.CSECRET_KEY, loGetClientSecret.CCLIENT_ID & "|" & lcTimeStamp)

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-timestamp",
                        .Value = lcTimeStamp
                    })

                    loListHeader.Add(New R_Common.R_NameValue() With {
                        .Name = "x-signature",
                        .Value = lcSign
                    })

                    lcCURL = System.Configuration.ConfigurationManager.AppSettings("CURL_BASE_REQUEST").ToString()

                    ' Serializes the whole histories request for the second hop.
                    lcJson = JsonConvert.SerializeObject(poParam)

                    ' Reads the CURL_GET_APPROVAL_DOCUMENT_HISTORIES route key, which differs from
                    ' the single-history key.
                    lcRoute = System.Configuration.ConfigurationManager.AppSettings("CURL_GET_APPROVAL_DOCUMENT_HISTORIES").ToString()
                    lcCoid = System.Configuration.ConfigurationManager.AppSettings("CURL_ROOT").ToString() & loGetClientSecret.CPROPERTY_ID.ToUpper()

                    ' Token hop, as in every other action.
                    loListTokenHeader = R_APIUtility.R_APIRequestObject(Of getTokenUserResultDTO)(System.Configuration.ConfigurationManager.AppSettings("CURL_REQUEST_TOKEN").ToString(), E_APIMethod.Post, loListHeader, "", False, lcCURL)

                    If loListTokenHeader IsNot Nothing Then
                        lcToken.Add(New R_Common.R_NameValue() With {
                            .Name = "Authorization",
                            .Value = loListTokenHeader.data.FirstOrDefault().access_token + .Value
                        })

                        ' Posts the JSON with the Authorization header, and deserializes the
                        ' histories result.
                        leResult = R_APIUtility.R_APIRequestObject(Of B2BgetApprovalDocumentHistoriesResultDTO)(lcRoute, E_APIMethod.Post, lcToken, lcJson, False, lcCoid)
                    End If
                End If

            Catch ex As Exception
                ' Stores the failure for ThrowExceptionIfErrors.
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return leResult
        End Function

        ''' <summary>
        ''' Computes the x-signature value as an HMAC-SHA256 of Message keyed by SecretKey, returned
        ''' as lower-case hex. Every action calls it with the property's secret and "client
        ''' id|timestamp".
        ''' </summary>
        Public Function Create_HMACSHA256_Sign(ByVal SecretKey As String, ByVal Message As String) As String
            ' Both key and message are ASCII-encoded. Any character outside 0–127 becomes '?'
            ' before hashing, so the receiver must encode the same way to match.
            Dim encoding As ASCIIEncoding = New ASCIIEncoding()
            Dim keyByte As Byte() = encoding.GetBytes(SecretKey)
            Dim messageBytes As Byte() = encoding.GetBytes(Message)

            ' The Using block disposes the HMAC instance after the hash is computed.
            Using hmacsha256 = New HMACSHA256(keyByte)
                Dim hashmessage = hmacsha256.ComputeHash(messageBytes)
                ' The 32-byte hash first becomes text like "AB-01-...", 95 characters long.
                ' Removing the dashes and lower-casing gives 64 hex characters; for example, bytes
                ' AB and 01 become "ab01".
                Return BitConverter.ToString(hashmessage).Replace("-", "").ToLower()
            End Using
        End Function
#End Region

    End Class
End Namespace
