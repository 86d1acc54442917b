Imports System.Web.Http
Imports R_Common
Imports R_Web.API
Imports TokenManagementBack
Imports System.Web.Http.Filters
Imports System.Net.Http
Imports System.Web.Http.Controllers
Imports System.Net.Http.Formatting
Imports System.Net
Imports R_Web.API.R_WebAPIUtility
Imports System.Web

''' <summary>
''' Web API authorization filter for the public endpoints. OnAuthorization reads the Authorization,
''' CLIENT_ID and CCUSTOMER_ID headers, looks up the API info for the client, validates the token
''' against the public constants, checks expiry, then asks _CheckAuthorization whether the token's
''' role may call the action. Any failure becomes a 401 or 403 response.
''' </summary>
Public Class R_PublicAuthorizationAttribute
    Inherits AuthorizationFilterAttribute

    Private _ExpiredRole As String

    ''' <summary>
    ''' Each step records an error in loEx and uses Exit Try to skip the rest. All failures then
    ''' meet at one place after the outer Try, which builds the response.
    ''' </summary>
    Public Overrides Sub OnAuthorization(actionContext As HttpActionContext)
        Dim loEx As New R_Exception
        Dim loToken As String
        Dim laToken() As String
        Dim lcCLIENT_ID As String
        Dim lcCCUSTOMER_ID As String
        Dim loTokenReturn As R_TokenValidatorResult
        Dim loTokenParameterValidation As R_WebAPIUtility.R_TokenValidatorParameter

        Try
            Logger.Log.Debug("Start")
            Dim oAPIInfo As PublicAPIInfoResultDTO
            Try
                ' With no Authorization header, the request fails with 4004 before the client
                ' headers are read.
                If actionContext.Request.Headers.Authorization Is Nothing Then
                    loEx.Add("4004", "Parameter Token not found")
                Else
                    loToken = actionContext.Request.Headers.Authorization.ToString()
                End If
            Catch ex As Exception
                loEx.Add("4004", "Parameter Token not found")
            End Try

            If loEx.Haserror Then
                Exit Try
            End If

            Try
                ' HttpHeaders.GetValues throws when the header is absent, so a missing CLIENT_ID
                ' normally reaches the Catch rather than the Is Nothing branch. Both paths give
                ' 4005.
                If actionContext.Request.Headers.GetValues("CLIENT_ID") Is Nothing Then
                    loEx.Add("4005", "Parameter Token not complete")
                Else
                    lcCLIENT_ID = actionContext.Request.Headers.GetValues("CLIENT_ID").First().Trim()
                End If
            Catch ex As Exception
                loEx.Add("4005", "Parameter Token not complete")
            End Try

            If loEx.Haserror Then
                Exit Try
            End If

            Try
                If actionContext.Request.Headers.GetValues("CCUSTOMER_ID") Is Nothing Then
                    loEx.Add("4005", "Parameter Token not complete")
                Else
                    lcCCUSTOMER_ID = actionContext.Request.Headers.GetValues("CCUSTOMER_ID").First().Trim()
                End If
            Catch ex As Exception
                loEx.Add("4005", "Parameter Token not complete")
            End Try

            If loEx.Haserror Then
                Exit Try
            End If

            ' The customer id and application id come from the stored API info, not from the
            ' request. They are the company and user the token must have been issued for.
            oAPIInfo = TokenManagementCls.PublicGetAPIInfoByClientId(lcCLIENT_ID.Trim(), lcCCUSTOMER_ID.Trim())
            loTokenParameterValidation.CoId = oAPIInfo.CCUSTOMER_ID
            loTokenParameterValidation.UserId = oAPIInfo.CAPPLICATION_ID

            laToken = loToken.Trim().Split(New Char() {" "c})

            loTokenParameterValidation.SecretCode = R_PublicTokenConstant.PUBLIC_SECRET_CODE
            loTokenParameterValidation.TokenIssuer = R_PublicTokenConstant.PUBLIC_TOKEN_ISSUER
            loTokenParameterValidation.TokenAudience = R_PublicTokenConstant.PUBLIC_TOKEN_AUDIENCE
            ' The token text is the part after the first space, so "Bearer abc" gives "abc". A
            ' bare "abc" has no space and is used as it is.
            loTokenParameterValidation.TokenString = If(laToken.Count > 1, laToken(1).Trim(), laToken(0).Trim())
            loTokenParameterValidation.CoId = loTokenParameterValidation.CoId.Trim()
            loTokenParameterValidation.UserId = loTokenParameterValidation.UserId.Trim()

            Try
                ' An exception from the validator becomes error 4006 and stops processing before
                ' the expiry check.
                loTokenReturn = R_WebAPIUtility.R_ValidateToken(loTokenParameterValidation)
            Catch ex As Exception
                loEx.Add("4006", "Token not valid")
            End Try

            If loEx.Haserror Then
                Exit Try
            End If

            ' The expiry date is compared with UTC now, so a token whose ExpiredDate has passed
            ' gets 4007 even though its signature validated.
            If Date.UtcNow > loTokenReturn.ExpiredDate Then
                loEx.Add("4007", "Token Expired")
                Exit Try
            End If

            ' _CheckAuthorization throws when the role is refused. The outer Catch adds that
            ' exception to loEx.
            _CheckAuthorization(actionContext, loTokenReturn.UserRole)

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        If loEx.Haserror Then
            ' The first error's number is compared, ignoring case, with "forbidden", the number
            ' _CheckAuthorization uses for a missing role. That case gives 403. Every other error,
            ' such as 4004 to 4007, gives 401.
            If loEx.ErrorList.FirstOrDefault.ErrNo.Equals("forbidden", StringComparison.InvariantCultureIgnoreCase) Then
                ' Setting actionContext.Response stops Web API from running the action and returns
                ' this JSON error body instead.
                actionContext.Response = New HttpResponseMessage(HttpStatusCode.Forbidden) With {
                    .Content = New ObjectContent(Of R_PublicExceptionResultDTO)(R_PublicExceptionAttribute.ConvertExceptiontoWebApiException(loEx), New JsonMediaTypeFormatter),
                    .ReasonPhrase = "Authorization Exception"
                }
            Else
                actionContext.Response = New HttpResponseMessage(HttpStatusCode.Unauthorized) With {
                    .Content = New ObjectContent(Of R_PublicExceptionResultDTO)(R_PublicExceptionAttribute.ConvertExceptiontoWebApiException(loEx), New JsonMediaTypeFormatter),
                    .ReasonPhrase = "Authorization Exception"
                }
            End If

            Logger.Log.Error(loEx)
        End If
        MyBase.OnAuthorization(actionContext)
        Logger.Log.Debug("end")
    End Sub

    ''' <summary>
    ''' Lets the call through unless the role repository lists the action and the given role is not
    ''' among its allowed roles.
    ''' </summary>
    Private Sub _CheckAuthorization(actionContext As HttpActionContext, lcRole As String)
        Dim loEx As New R_Exception

        Try
            Logger.Log.Debug("Start")

            Dim lcControllerName = actionContext.ControllerContext.ControllerDescriptor.ControllerName.Trim()
            Dim lcActionName = actionContext.ActionDescriptor.ActionName.Trim()
            ' For controller "Orders" and action "GetList", the key is "orders.getlist".
            ' Lower-casing means the repository keys must be lower case too.
            Dim lcActionFullName = (lcControllerName & "." & lcActionName).ToLower()

            Dim loRoleRepository As R_RoleRepository

            ' The repository is read from application state under "rolerepository". Without it,
            ' the check ends with no error.
            loRoleRepository = CType(HttpContext.Current.Application("rolerepository"), R_RoleRepository)

            If loRoleRepository Is Nothing Then
                'application start bermasalah
                Exit Try
            End If

            Dim llFound = False
            ' An exact action entry takes priority. Only when it is absent is the controller
            ' wildcard "orders.*" tried, and then its role list is used.
            If loRoleRepository.Actions.ContainsKey(lcActionFullName) = True Then
                'check targetnya satu satu
                llFound = True
            ElseIf loRoleRepository.Actions.ContainsKey((lcControllerName & ".*").ToLower()) = True Then
                llFound = True
                lcActionFullName = (lcControllerName & ".*").ToLower()
            End If

            If llFound = False Then
                'tidak ada di authorization masterpiece, berarti user boleh akses
                Exit Try
            End If

            If loRoleRepository.Actions(lcActionFullName).Contains(lcRole) = False Then
                loEx.Add("forbidden", "Not Authorized for action " & lcActionFullName)
            End If

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        If loEx.Haserror = True Then
            Logger.Log.Error(loEx)
        End If

        ' A recorded error is thrown to OnAuthorization, which turns a "forbidden" error into a
        ' 403.
        loEx.ThrowExceptionIfErrors()

        Logger.Log.Debug("End")
    End Sub

End Class
