' Serves terms and conditions, the working-permit save and unit lookups as POST endpoints under
' api/BPT10200. Each action passes its DTO to a CommonCLS created for that request and raises
' collected errors after the try block. MaintainWorkingPermit calls the same service method as the
' routes of the same name under api/BPI10100 and api/BPT10300.
Imports System.Web.Http
Imports R_Common
Imports GalteLio.GalteLiopar
Imports GalteLio.GalteLioService

Namespace Controllers
    <RoutePrefix("api/BPT10200")>
    Public Class BPT10200Controller
        Inherits ApiController

#Region "GetTermAndCondition"
        <Route("GetTermAndCondition"), HttpPost>
        Function GetTermAndCondition(ByVal poPar As GetTermAndConditionPar) As List(Of RSP_BP_GET_TERM_CONDITION_DTO)
            ' Left unassigned until the service returns, and a failure is raised by
            ' ThrowExceptionIfErrors before the return reads it.
            Dim loRtn As List(Of RSP_BP_GET_TERM_CONDITION_DTO)
            Dim loEx As New R_Exception
            Dim loCls As CommonCLS

            Try
                loCls = New CommonCLS()
                loRtn = loCls.GetTermAndCondition(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
#End Region

#Region "MaintainWorkingPermit"
        <Route("MaintainWorkingPermit"), HttpPost>
        Function MaintainWorkingPermit(ByVal poPar As MaintainWorkingPermitPar) As String

            Dim loEx As New R_Exception

            Try
                Dim loCls As New CommonCLS()
                loCls.MaintainWorkingPermit(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return "OK"
        End Function

#End Region

#Region "GetUnitType"

        ''' <summary>
        ''' The request is a GetUnitTypePar, but the rows come back as RSP_BP_GET_TENANT_UNIT_DTO,
        ''' the tenant-unit result shape.
        ''' </summary>
        <Route("GetUnitType"), HttpPost>
        Function GetUnitType(ByVal poPar As GetUnitTypePar) As List(Of RSP_BP_GET_TENANT_UNIT_DTO)
            Dim loRtn As List(Of RSP_BP_GET_TENANT_UNIT_DTO)
            Dim loEx As New R_Exception
            Dim loCls As CommonCLS

            Try
                loCls = New CommonCLS()
                loRtn = loCls.GetUnitType(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

#End Region

    End Class
End Namespace
