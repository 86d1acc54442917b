Imports R_Web.API.R_WebAPIUtility
Imports System.Web
Imports System.Web.Http
Imports TokenManagementBack

Namespace Controllers
    <RoutePrefix("api/PublicTokenManagement")>
    Public Class PublicTokenManagementController
        Inherits ApiController

        ''' <summary>
        ''' OverrideAuthorization drops authorization filters set at controller or global scope, so
        ''' this endpoint can be called before the client holds a token. Its own check is the client
        ''' credential validation below.
        ''' </summary>
        <OverrideAuthorization>
        <HttpPost>
        <Route("PublicTokenService")>
        Public Function PublicTokenService(ByVal poTokenPar As R_PublicTokenParameterDTO) As R_PublicTokenResultDTO
            Dim loTokenResult As TokenManagementBack.PublicTokenValidationResultDTO
            Dim llOK As Boolean
            Dim loClass As New TokenManagementBack.TokenManagementCls
            Dim loTokenPar As TokenManagementBack.TokenParameterDTO
            Dim loEx As New R_Common.R_Exception
            Dim lcToken As String
            Dim loResult As New R_PublicTokenResultDTO

            Try
                Try
                    ' Only CLIENT_ID, CLIENT_SECRET and CCUSTOMER_ID are copied into the
                    ' validation parameter.
                    loTokenPar = New TokenManagementBack.TokenParameterDTO With {.CLIENT_ID = poTokenPar.CLIENT_ID,
                                                                                 .CLIENT_SECRET = poTokenPar.CLIENT_SECRET,
                                                                                 .CCUSTOMER_ID = poTokenPar.CCUSTOMER_ID}
                    loTokenResult = loClass.PublicTokenValidation(loTokenPar)
                    ' Set only if PublicTokenValidation returns without throwing; any exception
                    ' leaves llOK False.
                    llOK = True
                Catch ex As Exception
                    ' The exception is logged but not passed to the caller, who sees only the
                    ' generic 4003 error added below.
                    Logger.Log.Error(ex)
                End Try

                If llOK = False Then
                    loEx.Add("4003", "Security validation fail")
                    ' Exit Try skips token generation, so loTokenResult is never read unassigned,
                    ' and the 4003 error is raised by ThrowExceptionIfErrors.
                    Exit Try
                End If

                ' The application's parameters are shared by every request: the token is made on a copy.
                Dim loAppTokenPar As R_Web.API.R_WebAPIUtility.R_TokenGeneratorParameter = HttpContext.Current.Application.Item(R_PublicTokenConstant.APPLICATION_TOKEN_PARAMETER_NAME)
                ' Only the three expiry settings come from the application parameter; secret,
                ' audience and issuer are the public constants.
                Dim loTokenGeneratorPar As New R_Web.API.R_WebAPIUtility.R_TokenGeneratorParameter With {.ExpiredMode = loAppTokenPar.ExpiredMode,
                    .ExpiredValue = loAppTokenPar.ExpiredValue, .ExpiredToleranceValueInMinutes = loAppTokenPar.ExpiredToleranceValueInMinutes}
                With loTokenGeneratorPar
                    .SecretCode = R_PublicTokenConstant.PUBLIC_SECRET_CODE
                    .TokenAudience = R_PublicTokenConstant.PUBLIC_TOKEN_AUDIENCE
                    .TokenIssuer = R_PublicTokenConstant.PUBLIC_TOKEN_ISSUER
                    ' The token carries the validated customer id as CoId and the application id
                    ' as UserId, with the fixed role 3rdParty, so each token is tied to one
                    ' customer-application pair.
                    .CoId = loTokenResult.CCUSTOMER_ID  'param1
                    .UserId = loTokenResult.CAPPLICATION_ID   'param2
                    .UserRole = "3rdParty"
                    lcToken = R_GenerateToken(loTokenGeneratorPar)
                End With

                loResult.data = New R_PublicTokenResultData With {
                    .CTOKEN = lcToken
                    }
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult

        End Function


    End Class
End Namespace
