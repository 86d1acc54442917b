Imports System.Web.Http
Imports R_Common

Namespace Controllers
    ''' <summary>
    ''' Actions answer POST at api/BPT30100/ plus the Route name. GetEformList and GetEformDetail
    ''' here take the same parameter types and call the same CommonCLS methods as the BPT20100
    ''' actions with those names.
    ''' </summary>
    <RoutePrefix("api/BPT30100")>
    Public Class BPT30100Controller
        Inherits ApiController

        <Route("GetEformAdmin")>
        <HttpPost>
        Public Function GetEformAdmin(ByVal poPar As GetEformAdminPar) As List(Of RSP_BP_GET_EFORM_ADMIN_DTO)

            ' Any exception from CommonCLS is added to loEx and raised after the Try by
            ' ThrowExceptionIfErrors, so loResult is only returned from a call that completed.
            Dim loEx As New R_Exception
            Dim loResult As List(Of RSP_BP_GET_EFORM_ADMIN_DTO)

            Try
                Dim loCls As New CommonCLS

                loResult = loCls.GetEformAdmin(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loResult
        End Function

        <Route("SubmitCompletedEform")>
        <HttpPost>
        Public Function SubmitCompletedEform(ByVal poPar As SubmitCompletedEformPar) As String
            Dim loEx As New R_Exception

            Try
                Dim loCls As New CommonCLS()

                ' Completed forms are submitted through CommonCLS, while submitOngoingEForm below
                ' goes through WSV00100CLS, so the two submit paths do not share a class.
                loCls.SubmitCompletedEform(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            ' The success answer is the literal "OK", because the submit call returns nothing.
            Return "OK"
        End Function

        <Route("GetEformList")>
        <HttpPost>
        Public Function GetEformList(ByVal poPar As GetEformListPar) As List(Of RSP_BP_GET_EFORM_LIST_DTO)

            Dim loEx As New R_Exception
            Dim loResult As List(Of RSP_BP_GET_EFORM_LIST_DTO)

            Try
                Dim loCls As New CommonCLS

                ' This matches BPT20100.GetEformList exactly, so a change to GetEformListPar or
                ' the result DTO affects both routes.
                loResult = loCls.GetEformList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loResult
        End Function

        <Route("GetInternalURL")>
        <HttpPost>
        Public Function GetInternalURL(ByVal poPar As GetInternalURLPar) As List(Of RSP_BP_GET_PROPERTY_INTERNAL_URL_DTO)

            Dim loEx As New R_Exception
            Dim loResult As List(Of RSP_BP_GET_PROPERTY_INTERNAL_URL_DTO)

            Try
                Dim loCls As New CommonCLS

                ' The URL rows come back as CommonCLS returns them, with no shaping in the
                ' controller.
                loResult = loCls.GetInternalURL(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loResult
        End Function

        <Route("submitOngoingEForm")>
        <HttpPost>
        Public Sub submitOngoingEForm(ByVal poPar As submitOngoingEFormDTO)
            Dim loEx As New R_Exception()
            ' Unlike the other actions, the class instance is created before the Try. An exception
            ' from the WSV00100CLS constructor therefore escapes directly instead of being
            ' collected in loEx.
            Dim loCls As New WSV00100CLS()

            Try
                loCls.submitOngoingEForm(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            ' As a Sub, this returns no body on success.
            loEx.ThrowExceptionIfErrors()
        End Sub

        <Route("GetEformDetail")>
        <HttpPost>
        Public Function GetEformDetail(ByVal poPar As GetEformDetailPar) As List(Of RSP_BP_GET_EFORM_DETAIL_DTO)

            Dim loEx As New R_Exception
            Dim loResult As List(Of RSP_BP_GET_EFORM_DETAIL_DTO)

            Try
                Dim loCls As New CommonCLS

                loResult = loCls.GetEformDetail(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loResult
        End Function
    End Class
End Namespace
