' Serves e-form report rows under the route prefix api/BPM00100 (route
' api/BPM00100/getEformReport), passing the request DTO straight to CommonCLS.getEformReport and
' raising any collected error after the call.
Imports GalteLio.GalteLioService
Imports GalteLio.GalteLiopar
Imports R_Common
Imports System.Web.Http
Imports R_Web.API

Namespace Controllers
    <RoutePrefix("api/BPM00100")>
    Public Class BPR00100Controller
        Inherits ApiController

#Region "Override"
        <Route("getEformReport"), HttpPost>
        Public Function getEformReport(ByVal poPar As getEformReportListDTO) As List(Of getEformReportListResultDTO)
            Dim loEx As New R_Exception
            ' The empty list is replaced by the service result, and it is returned only if no
            ' error was collected.
            Dim loRtn As New List(Of getEformReportListResultDTO)
            Dim loCls As New CommonCLS()

            Try
                loRtn = loCls.getEformReport(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            Return loRtn
        End Function
#End Region

    End Class
End Namespace
