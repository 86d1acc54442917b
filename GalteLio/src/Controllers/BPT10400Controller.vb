Imports System.Web.Http
Imports R_Common
Imports GalteLio.GalteLiopar
Imports GalteLio.GalteLioService

Namespace Controllers
    ''' <summary>
    ''' Mirrors the three BPT10200 endpoints under this prefix and adds GetOvertimeFor.
    ''' </summary>
    <RoutePrefix("api/BPT10400")>
    Public Class BPT10400Controller
        Inherits ApiController

#Region "GetTermAndCondition"
        ''' <summary>
        ''' Each action creates a new CommonCLS for the request and passes the posted parameter
        ''' object straight to the method of the same name, so the controller keeps no state between
        ''' calls.
        ''' </summary>
        <Route("GetTermAndCondition"), HttpPost>
        Function GetTermAndCondition(ByVal poPar As GetTermAndConditionPar) As List(Of RSP_BP_GET_TERM_CONDITION_DTO)
            Dim loRtn As List(Of RSP_BP_GET_TERM_CONDITION_DTO)
            Dim loEx As New R_Exception
            Dim loCls As CommonCLS

            ' An exception from either the constructor or the service call is collected into loEx
            ' instead of leaving the method at once; ThrowExceptionIfErrors then raises it as an
            ' R_Exception.
            Try
                loCls = New CommonCLS()
                loRtn = loCls.GetTermAndCondition(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            ' The list is returned exactly as the service built it, with no filtering or sorting
            ' here.
            Return loRtn
        End Function
#End Region

#Region "MaintainWorkingPermit"
        <Route("MaintainWorkingPermit"), HttpPost>
        Function MaintainWorkingPermit(ByVal poPar As MaintainWorkingPermitPar) As String

            Dim loEx As New R_Exception

            Try
                Dim loCls As New CommonCLS()
                ' Any value this call returns is discarded, because success is reported only by
                ' the fixed string below.
                loCls.MaintainWorkingPermit(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            ' "OK" goes back only when no error was collected, so the caller never gets a
            ' different string for a failure, only the thrown error.
            Return "OK"
        End Function

#End Region

#Region "GetUnitType"

        <Route("GetUnitType"), HttpPost>
        Function GetUnitType(ByVal poPar As GetUnitTypePar) As List(Of RSP_BP_GET_TENANT_UNIT_DTO)
            Dim loRtn As List(Of RSP_BP_GET_TENANT_UNIT_DTO)
            Dim loEx As New R_Exception
            Dim loCls As CommonCLS

            Try
                loCls = New CommonCLS()
                ' The parameter is of type GetUnitTypePar, but the result is a list of tenant unit
                ' DTOs.
                loRtn = loCls.GetUnitType(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

#End Region

#Region "GetOvertimeFor"

        ''' <summary>
        ''' This action takes no request body, so the list it returns does not depend on anything
        ''' the caller sends.
        ''' </summary>
        <Route("GetOvertimeFor"), HttpPost>
        Function GetOvertimeFor() As List(Of GET_OVERTIME_FOR_DTO)
            Dim loRtn As List(Of GET_OVERTIME_FOR_DTO)
            Dim loEx As New R_Exception
            Dim loCls As CommonCLS

            Try
                loCls = New CommonCLS()
                ' Unlike the other three actions, no parameter object is passed to the service.
                loRtn = loCls.GetOvertimeFor()

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            ' loRtn is set only inside Try, so Return is reached only after loEx has been checked.
            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

#End Region

    End Class
End Namespace
