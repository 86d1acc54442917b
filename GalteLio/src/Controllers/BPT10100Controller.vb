Imports System.Web.Http
Imports R_Common

Namespace Controllers
    ''' <summary>
    ''' Each action here answers POST at api/BPT10100/ followed by its Route name, e.g.
    ''' api/BPT10100/GetUnitType, and creates a fresh CommonCLS per request, so no state carries
    ''' between calls.
    ''' </summary>
    <RoutePrefix("api/BPT10100")>
    Public Class BPT10100Controller
        Inherits ApiController

        <Route("GetTermAndCondition")>
        <HttpPost>
        Public Function GetTermAndCondition(ByVal poPar As GetTermAndConditionPar) As List(Of RSP_BP_GET_TERM_CONDITION_DTO)

            ' Failures inside the Try are collected here instead of leaving the method, then
            ' handed to ThrowExceptionIfErrors after the block, so every action reports errors
            ' from one place.
            Dim loEx As New R_Exception
            Dim loResult As List(Of RSP_BP_GET_TERM_CONDITION_DTO)

            Try
                Dim loCls As New CommonCLS

                ' If this call throws, loResult is never assigned and stays Nothing, so returning
                ' a real list depends on the call succeeding.
                loResult = loCls.GetTermAndCondition(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loResult
        End Function

        <Route("MaintainWorkingPermit")>
        <HttpPost>
        Public Function MaintainWorkingPermit(ByVal poPar As MaintainWorkingPermitPar) As String
            Dim loEx As New R_Exception

            Try
                Dim loCls As New CommonCLS()

                loCls.MaintainWorkingPermit(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            ' CommonCLS.MaintainWorkingPermit gives nothing back, so success is reported as the
            ' fixed string "OK".
            Return "OK"
        End Function

        <Route("GetUnitType")>
        <HttpPost>
        Public Function GetUnitType(ByVal poPar As GetUnitTypePar) As List(Of RSP_BP_GET_TENANT_UNIT_DTO)

            Dim loEx As New R_Exception
            Dim loResult As List(Of RSP_BP_GET_TENANT_UNIT_DTO)

            Try
                Dim loCls As New CommonCLS

                ' This has the same collect-then-raise shape as GetTermAndCondition; only the
                ' CommonCLS method and the result type differ.
                loResult = loCls.GetUnitType(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loResult
        End Function
    End Class
End Namespace
