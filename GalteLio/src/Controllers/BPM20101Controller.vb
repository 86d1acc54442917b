' Handles admin sign-in and admin account actions as POST endpoints under api/BPM20101, each
' passing its request DTO to a CommonCLS created for that request. AdminLogin checks the
' credentials through the service, then issues a token from the application's shared token
' settings and adds a download URL for the property built from configuration. In every action,
' errors are collected into an R_Exception and raised after the try block.
Imports System.Web.Http
Imports R_Common
Imports GalteLio.GalteLiopar
Imports GalteLio.GalteLioService
Imports System.Web
Imports R_Web.API
Imports System.Configuration

Namespace Controllers
    <RoutePrefix("api/BPM20101")>
    Public Class BPM20101Controller
        Inherits ApiController

#Region "Override"

#Region "AdminLogin"
        ''' <summary>
        ''' OverrideAuthorization lifts the authorization filters set at controller or global level,
        ''' so this action can be called before the caller has a token.
        ''' </summary>
        <OverrideAuthorization>
        <Route("AdminLogin"), HttpPost>
        Function AdminLogin(ByVal poPar As AdminLoginPar) As RSP_BP_ADMIN_LOGIN_DTO

            Dim loRtn As RSP_BP_ADMIN_LOGIN_DTO
            Dim loEx As New R_Exception
            Dim loCls As CommonCLS
            Dim loTokenPar As R_WebAPIUtility.R_TokenGeneratorParameter

            Try
                loCls = New CommonCLS()
                loRtn = loCls.AdminLogin(poPar)

                '=========== Token Section =================
                ' The application's parameters are shared by every request: the token is made on a copy.
                Dim loAppTokenPar = CType(HttpContext.Current.Application(R_PublicTokenConstant.APPLICATION_TOKEN_PARAMETER_NAME), R_WebAPIUtility.R_TokenGeneratorParameter)
                loTokenPar = New R_WebAPIUtility.R_TokenGeneratorParameter With {.ExpiredMode = loAppTokenPar.ExpiredMode, .ExpiredValue = loAppTokenPar.ExpiredValue,
                    .ExpiredToleranceValueInMinutes = loAppTokenPar.ExpiredToleranceValueInMinutes, .SecretCode = loAppTokenPar.SecretCode,
                    .TokenAudience = loAppTokenPar.TokenAudience, .TokenIssuer = loAppTokenPar.TokenIssuer}

                ' These token values come from the request DTO, not from the login result returned
                ' by the service.
                loTokenPar.CoId = poPar.CPROPERTY_ID
                loTokenPar.UserId = poPar.CADMIN_ID
                loTokenPar.UserRole = "AdminRole"

                loRtn.CTOKEN = R_WebAPIUtility.R_GenerateToken(loTokenPar)

                ' The UPLOAD-DOWNLOAD-PJ setting is a format string whose {0} receives the
                ' property ID, so "files/{0}" with property P01 gives "files/P01". A blank setting
                ' yields an empty URL, and a missing key makes ToString throw, which ends in the
                ' catch.
                If Not String.IsNullOrWhiteSpace(ConfigurationManager.AppSettings("UPLOAD-DOWNLOAD-PJ").ToString()) Then
                    loRtn.CDOWNLOAD_URL = String.Format(ConfigurationManager.AppSettings("UPLOAD-DOWNLOAD-PJ").ToString(), poPar.CPROPERTY_ID)
                Else
                    loRtn.CDOWNLOAD_URL = ""
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn

        End Function
#End Region


#End Region

#Region "ChangeAdminPassword"
        ''' <summary>
        ''' Without OverrideAuthorization, this action and getUserMenuApprList stay under whatever
        ''' authorization filters apply to the controller.
        ''' </summary>
        <Route("ChangeAdminPassword"), HttpPost>
        Function ChangeAdminPassword(ByVal poPar As ChangeAdminPasswordPar) As String

            Dim loEx As New R_Exception

            Try
                Dim loCls As New CommonCLS()
                loCls.ChangeAdminPassword(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return "OK"
        End Function
#End Region


#Region "getUserMenu"

        <Route("getUserMenuApprList"), HttpPost>
        Function getUserMenuApprList(ByVal poPar As getUserMenuApprListDTO) As List(Of getUserMenuApprListResultDTO)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getUserMenuApprListResultDTO)
            Dim loCls As New CommonCLS()

            Try
                loRtn = loCls.GetUserMenuApprList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn

        End Function

#End Region

    End Class
End Namespace
