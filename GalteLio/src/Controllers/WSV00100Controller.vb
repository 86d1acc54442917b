Imports R_Common
Imports System.Web.Http
Imports GalteLio.OperationSalesBack

Namespace Controllers
    <RoutePrefix("api/WSV00100")>
    Public Class WSV00100Controller
        Inherits ApiController

#Region "Method Facility"

        ''' <summary>
        ''' Unlike PMI00100Controller, these endpoints have no token gate: the DTO goes straight to
        ''' WSV00100CLS.
        ''' </summary>
        <Route("ViewFacilityList")>
        <HttpPost()>
        Public Function ViewFacilityList(ByVal poPar As getFacilityListDTO) As List(Of getFacilityListResultDTO)
            Dim loEx As New R_Exception
            ' Left unassigned here; it is set only when getFacilityList returns normally, and on
            ' an exception the Return is preceded by ThrowExceptionIfErrors.
            Dim loResult As List(Of getFacilityListResultDTO)
            Dim loClass As New WSV00100CLS

            Try
                loResult = loClass.getFacilityList(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Forwards the payment confirmation and returns no body. An exception from
        ''' confirmPaymentBookingFacility is collected and rethrown after the Try.
        ''' </summary>
        <Route("confirmPaymentBookingFacility")>
        <HttpPost()>
        Public Sub confirmPaymentBookingFacility(ByVal poPar As confirmPaymentBookingFacilityDTO)
            Dim loEx As New R_Exception
            Dim loClass As New WSV00100CLS

            Try
                loClass.confirmPaymentBookingFacility(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

#End Region



    End Class
End Namespace
