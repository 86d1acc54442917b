Imports System.Web.Http
Imports R_Common

Namespace Controllers
    ''' <summary>
    ''' Actions answer POST at api/BPT20100/ plus the Route name, and each builds its own CommonCLS,
    ''' so nothing is shared between requests.
    ''' </summary>
    <RoutePrefix("api/BPT20100")>
    Public Class BPT20100Controller
        Inherits ApiController

        <Route("GetEformList")>
        <HttpPost>
        Public Function GetEformList(ByVal poPar As GetEformListPar) As List(Of RSP_BP_GET_EFORM_LIST_DTO)

            ' Exceptions from CommonCLS are added to loEx rather than thrown at once, and
            ' ThrowExceptionIfErrors after the Try raises them. Every action in this controller
            ' keeps the same error path.
            Dim loEx As New R_Exception
            Dim loResult As List(Of RSP_BP_GET_EFORM_LIST_DTO)

            Try
                Dim loCls As New CommonCLS

                ' The list is passed through as CommonCLS builds it, with no filtering or paging
                ' here. If the call throws, loResult stays Nothing.
                loResult = loCls.GetEformList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loResult
        End Function

        <Route("GetEformDetail")>
        <HttpPost>
        Public Function GetEformDetail(ByVal poPar As GetEformDetailPar) As List(Of RSP_BP_GET_EFORM_DETAIL_DTO)

            Dim loEx As New R_Exception
            Dim loResult As List(Of RSP_BP_GET_EFORM_DETAIL_DTO)

            Try
                Dim loCls As New CommonCLS

                ' poPar goes straight to CommonCLS.GetEformDetail. BPT30100 has an action with the
                ' same name, parameter type and call under its own prefix.
                loResult = loCls.GetEformDetail(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loResult
        End Function

        <Route("ApproveEformProcess")>
        <HttpPost>
        Public Function ApproveEformProcess(ByVal poPar As ApproveEformProcessPar) As String
            Dim loEx As New R_Exception

            Try
                Dim loCls As New CommonCLS()

                ' Approval returns no data from CommonCLS, so the caller only gets the fixed "OK"
                ' below on success.
                loCls.ApproveEformProcess(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return "OK"
        End Function

        <Route("GetEformApprover")>
        <HttpPost>
        Public Function GetEformApprover(ByVal poPar As GetEformApproverPar) As List(Of RSP_BP_GET_EFORM_APPROVER_DTO)

            Dim loEx As New R_Exception
            Dim loResult As List(Of RSP_BP_GET_EFORM_APPROVER_DTO)

            Try
                Dim loCls As New CommonCLS

                ' Approver rows are returned exactly as CommonCLS produces them.
                loResult = loCls.GetEformApprover(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loResult
        End Function

        <Route("GetTotalOutstandingForm")>
        <HttpPost>
        Public Function GetTotalOutstandingForm(ByVal poPar As GetTotalOutstandingFormPar) As List(Of RSP_BP_GET_TOTAL_OUTSTANDING_EFORM_DTO)

            Dim loEx As New R_Exception
            Dim loResult As List(Of RSP_BP_GET_TOTAL_OUTSTANDING_EFORM_DTO)

            Try
                Dim loCls As New CommonCLS

                ' This is a pass-through like the other reads. A failure leaves loResult as
                ' Nothing until ThrowExceptionIfErrors runs.
                loResult = loCls.GetTotalOutstandingForm(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loResult
        End Function

        <Route("UpdateUserAddInfo")>
        <HttpPost>
        Public Sub UpdateUserAddInfo(ByVal poPar As UpdateUserAddInfoPar)
            ' UpdateUserAddInfo is declared as a Sub, so a successful request gets an empty
            ' response (Web API answers void actions with 204 No Content), unlike
            ' ApproveEformProcess, which answers "OK".
            Dim loEx As New R_Exception

            Try
                Dim loCls As New CommonCLS()

                loCls.UpdateUserAddInfo(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        <Route("UpdateReadTransaction")>
        <HttpPost>
        Public Sub UpdateReadTransaction(ByVal poPar As UpdateReadTransactionPar)
            ' This has the same empty-response shape as UpdateUserAddInfo; only the CommonCLS
            ' method and parameter type differ.
            Dim loEx As New R_Exception

            Try
                Dim loCls As New CommonCLS()

                loCls.UpdateReadTransaction(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
    End Class
End Namespace
