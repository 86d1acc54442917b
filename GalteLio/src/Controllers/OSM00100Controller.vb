Imports System.Web.Http

Namespace Controllers
    ''' <summary>
    ''' Every route below is joined to this prefix, so for example getVendorList is reached as POST
    ''' api/OSM00100/getVendorList. Each action builds its own OrderingSystemCLS, so no state
    ''' carries over between requests.
    ''' </summary>
    <RoutePrefix("api/OSM00100")>
    Public Class OSM00100Controller
        Inherits ApiController

        ''' <summary>
        ''' OverrideAuthorization makes Web API skip the authorization filters set at controller or
        ''' global scope for this action. It can therefore be called without meeting the checks
        ''' those filters impose.
        ''' </summary>
        <HttpPost>
        <Route("getVendorList")>
        <OverrideAuthorization>
        Public Function getVendorList(poPar As getVendorListDTO) As List(Of getVendorListResultDTO)
            ' An exception from the business call is added to loEx instead of leaving the Catch.
            ' Only the ThrowExceptionIfErrors call after the Try can pass it on, so that call has
            ' to stay below the block.
            Dim loEx As New R_Common.R_Exception
            ' If the call throws, loResult still holds this empty list rather than Nothing.
            Dim loResult As New List(Of getVendorListResultDTO)
            Dim loCls As New OrderingSystemCLS()
            Try
                loResult = loCls.getVendorList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        <HttpPost>
        <Route("getVendorDetail")>
        <OverrideAuthorization>
        Public Function getVendorDetail(poPar As getVendorDetailDTO) As getVendorDetailResultDTO
            Dim loEx As New R_Common.R_Exception
            Dim loResult As New getVendorDetailResultDTO
            Dim loCls As New OrderingSystemCLS()
            Try
                loResult = loCls.getVendorDetail(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' This action and getVendorUserDetail carry no OverrideAuthorization, unlike the vendor
        ''' and login actions. Any authorization filters set at controller or global scope are
        ''' enforced on them.
        ''' </summary>
        <HttpPost>
        <Route("getVendorUserList")>
        Public Function getVendorUserList(poPar As getVendorUserListDTO) As List(Of getVendorUserListResultDTO)
            Dim loEx As New R_Common.R_Exception
            Dim loResult As New List(Of getVendorUserListResultDTO)
            Dim loCls As New OrderingSystemCLS()
            Try
                loResult = loCls.getVendorUserList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        <HttpPost>
        <Route("getVendorUserDetail")>
        Public Function getVendorUserDetail(poPar As getVendorUserDetailDTO) As getVendorUserDetailResultDTO
            Dim loEx As New R_Common.R_Exception
            Dim loResult As New getVendorUserDetailResultDTO
            Dim loCls As New OrderingSystemCLS()
            Try
                loResult = loCls.getVendorUserDetail(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Login is exempt from inherited authorization filters, like the vendor lookups. It
        ''' follows the same collect-then-throw error pattern as every other action here.
        ''' </summary>
        <HttpPost>
        <Route("OsUserLogin")>
        <OverrideAuthorization>
        Public Function OsUserLogin(poPar As OsUserLoginDTO) As OsUserLoginResultDTO
            Dim loEx As New R_Common.R_Exception
            Dim loResult As New OsUserLoginResultDTO
            Dim loCls As New OrderingSystemCLS()
            Try
                loResult = loCls.OsUserLogin(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        <HttpPost>
        <Route("OsValidateVendorAvailability")>
        <OverrideAuthorization>
        Public Function OsValidateVendorAvailability(poPar As OsValidateVendorAvailabilityDTO) As OsValidateVendorAvailabilityResultDTO
            Dim loEx As New R_Common.R_Exception
            ' If OsValidateVendorAvailability throws, loResult keeps this freshly created object.
            Dim loResult As New OsValidateVendorAvailabilityResultDTO
            Dim loCls As New OrderingSystemCLS()
            Try
                loResult = loCls.OsValidateVendorAvailability(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

    End Class
End Namespace
