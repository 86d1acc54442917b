Imports System.Web.Http
Namespace Controllers
    ''' <summary>
    ''' Every action is POST under this prefix, for example api/OST00100/insertOrder. Each one
    ''' forwards its body DTO unchanged to a new OrderingSystemCLS created per request, and returns
    ''' that class's result.
    ''' </summary>
    <RoutePrefix("api/OST00100")>
    Public Class OST00100Controller
        Inherits ApiController


        ''' <summary>
        ''' OverrideAuthorization exempts this action from authorization filters declared at
        ''' controller or global scope. The same holds for every action in this class except
        ''' getTransactionStatusList.
        ''' </summary>
        <HttpPost>
        <Route("getVendorOrderList")>
        <OverrideAuthorization>
        Public Function getVendorOrderList(poPar As getVendorOrderListDTO) As List(Of getVendorOrderListResultDTO)
            ' Exceptions from OrderingSystemCLS are added to loEx rather than rethrown in the
            ' Catch. ThrowExceptionIfErrors after the Try is the single point where they can reach
            ' the caller.
            Dim loEx As New R_Common.R_Exception
            ' Pre-created so that loResult is an empty list, not Nothing, if the call throws.
            Dim loResult As New List(Of getVendorOrderListResultDTO)
            Dim loCls As New OrderingSystemCLS()
            Try
                loResult = loCls.getVendorOrderList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        <HttpPost>
        <Route("getTenantOrderList")>
        <OverrideAuthorization>
        Public Function getTenantOrderList(poPar As getTenantOrderListDTO) As List(Of getTenantOrderListResultDTO)
            Dim loEx As New R_Common.R_Exception
            Dim loResult As New List(Of getTenantOrderListResultDTO)
            Dim loCls As New OrderingSystemCLS()
            Try
                loResult = loCls.getTenantOrderList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Sub actions send no data back; on success Web API replies with an empty 204 response.
        ''' The only way a failure can reach the client is through ThrowExceptionIfErrors.
        ''' </summary>
        <HttpPost>
        <Route("acceptOrder")>
        <OverrideAuthorization>
        Public Sub acceptOrder(poPar As acceptOrderDTO)
            Dim loEx As New R_Common.R_Exception
            Dim loCls As New OrderingSystemCLS()
            Try
                ' No check on the DTO is made here. Any rule about which orders may be accepted
                ' lies in OrderingSystemCLS.acceptOrder.
                loCls.acceptOrder(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        <HttpPost>
        <Route("getExpectedDeliveryTimeList")>
        <OverrideAuthorization>
        Public Function getExpectedDeliveryTimeList(poPar As getExpectedDeliveryTimeListDTO) As List(Of getExpectedDeliveryTimeListResultDTO)
            ' Same pattern as the other list actions: an empty list is created, replaced by the
            ' class result, and errors are deferred to ThrowExceptionIfErrors.
            Dim loEx As New R_Common.R_Exception
            Dim loResult As New List(Of getExpectedDeliveryTimeListResultDTO)
            Dim loCls As New OrderingSystemCLS()
            Try
                loResult = loCls.getExpectedDeliveryTimeList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        <HttpPost>
        <Route("getOrderDetail")>
        <OverrideAuthorization>
        Public Function getOrderDetail(poPar As getOrderDetailDTO) As getOrderDetailResultDTO
            Dim loEx As New R_Common.R_Exception
            Dim loResult As New getOrderDetailResultDTO
            Dim loCls As New OrderingSystemCLS()
            Try
                loResult = loCls.getOrderDetail(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' insertOrder, cancelOrder and deliverOrder share the acceptOrder shape. The DTO is passed
        ''' straight through and nothing is returned on success.
        ''' </summary>
        <HttpPost>
        <Route("insertOrder")>
        <OverrideAuthorization>
        Public Sub insertOrder(poPar As insertOrderDTO)
            Dim loEx As New R_Common.R_Exception
            Dim loCls As New OrderingSystemCLS()
            Try
                ' The insert runs inside the Try, so an exception is collected by loEx and raised
                ' only after the block ends.
                loCls.insertOrder(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        <HttpPost>
        <Route("cancelOrder")>
        <OverrideAuthorization>
        Public Sub cancelOrder(poPar As cancelOrderDTO)
            Dim loEx As New R_Common.R_Exception
            Dim loCls As New OrderingSystemCLS()
            Try
                loCls.cancelOrder(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            ' Raises any exception collected from cancelOrder; without this call a failed cancel
            ' would look like a 204 success.
            loEx.ThrowExceptionIfErrors()
        End Sub

        <HttpPost>
        <Route("deliverOrder")>
        <OverrideAuthorization>
        Public Sub deliverOrder(poPar As deliverOrderDTO)
            Dim loEx As New R_Common.R_Exception
            Dim loCls As New OrderingSystemCLS()
            Try
                loCls.deliverOrder(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            ' Same role for deliverOrder: dropping this call would report failed deliveries as
            ' successful.
            loEx.ThrowExceptionIfErrors()
        End Sub

        <HttpPost>
        <Route("getAvailableVendorList")>
        <OverrideAuthorization>
        Public Function getAvailableVendorList(poPar As getAvailableVendorListDTO) As List(Of getAvailableVendorListResultDTO)
            Dim loEx As New R_Common.R_Exception
            Dim loResult As New List(Of getAvailableVendorListResultDTO)
            Dim loCls As New OrderingSystemCLS()
            Try
                ' The request DTO is passed to OrderingSystemCLS unchanged.
                loResult = loCls.getAvailableVendorList(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Takes no request body and has no OverrideAuthorization, so inherited authorization
        ''' filters apply here. It is still POST-only, so a GET to this route does not match.
        ''' </summary>
        <HttpPost>
        <Route("getTransactionStatusList")>
        Public Function getTransactionStatusList() As List(Of getTransactionStatusListDTO)
            Dim loEx As New R_Common.R_Exception
            Dim loResult As New List(Of getTransactionStatusListDTO)
            Dim loCls As New OrderingSystemCLS()
            Try
                ' Called without arguments, so the list returned does not depend on anything in
                ' the request.
                loResult = loCls.getTransactionStatusList()
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function
    End Class
End Namespace
