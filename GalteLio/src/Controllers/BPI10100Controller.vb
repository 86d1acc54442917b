' Exposes e-form lookups and the working-permit save as POST endpoints under api/BPI10100, and
' each action creates a CommonCLS per request and passes the request DTO to the method of the same
' name. Exceptions are collected into an R_Exception and raised after the try block, so a result
' is returned only when the service call succeeded.
Imports System.Web.Http
Imports R_Common
Imports GalteLio.GalteLiopar
Imports GalteLio.GalteLioService

Namespace Controllers
    <RoutePrefix("api/BPI10100")>
    Public Class BPI10100Controller
        Inherits ApiController

#Region "Overriding"

#Region "GetEformList"
        <Route("GetEformList"), HttpPost>
        Function GetEformList(ByVal poPar As GetEformListPar) As List(Of RSP_BP_GET_EFORM_LIST_DTO)
            ' Declared without a value. It is read only after ThrowExceptionIfErrors, so the
            ' return is reached only when the assignment in the try block ran.
            Dim loRtn As List(Of RSP_BP_GET_EFORM_LIST_DTO)
            Dim loEx As New R_Exception
            Dim loCls As CommonCLS

            Try
                loCls = New CommonCLS()
                loRtn = loCls.GetEformList(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
#End Region


#Region "GetEformDetail"
        <Route("GetEformDetail"), HttpPost>
        Function GetEformDetail(ByVal poPar As GetEformDetailPar) As List(Of RSP_BP_GET_EFORM_DETAIL_DTO)
            Dim loRtn As List(Of RSP_BP_GET_EFORM_DETAIL_DTO)
            Dim loEx As New R_Exception
            Dim loCls As CommonCLS

            Try
                loCls = New CommonCLS()
                loRtn = loCls.GetEformDetail(poPar)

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

            ' The literal "OK" is the only success reply, and nothing from the service call is
            ' passed back.
            Return "OK"
        End Function
#End Region


#End Region

    End Class
End Namespace
