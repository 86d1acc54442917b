' Exposes terms and conditions and the working-permit save as POST endpoints under api/BPT10300,
' with the same CommonCLS calls and error handling as the matching actions in BPT10200Controller.
Imports System.Web.Http
Imports R_Common
Imports GalteLio.GalteLiopar
Imports GalteLio.GalteLioService

Namespace Controllers
    <RoutePrefix("api/BPT10300")>
    Public Class BPT10300Controller
        Inherits ApiController

#Region "GetTermAndCondition"
        <Route("GetTermAndCondition"), HttpPost>
        Function GetTermAndCondition(ByVal poPar As GetTermAndConditionPar) As List(Of RSP_BP_GET_TERM_CONDITION_DTO)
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
        ''' <summary>
        ''' Replies with the literal "OK" only when the service call raised nothing; otherwise the
        ''' collected error is thrown instead.
        ''' </summary>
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

    End Class
End Namespace
