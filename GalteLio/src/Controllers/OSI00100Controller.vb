Imports System.Web.Http
Imports R_Common

Namespace Controllers
    ''' <summary>
    ''' Product actions answer POST at api/OSI00100/ plus the Route name. Each builds its own
    ''' OrderingSystemCLS, collects any failure in loEx and raises it through
    ''' ThrowExceptionIfErrors.
    ''' </summary>
    <RoutePrefix("api/OSI00100")>
    Public Class OSI00100Controller
        Inherits ApiController

        ''' <summary>
        ''' OverrideAuthorization clears authorization filters set at controller or global level for
        ''' this action. The reads getProductList, getProductDetail and getAvailableProductList skip
        ''' those filters, while the insert, update and delete actions keep them.
        ''' </summary>
        <OverrideAuthorization>
        <Route("getProductList")>
        <HttpPost()>
        Public Function getProductList(poPar As getProductListDTO) As List(Of getProductListResultDTO)
            Dim loEx As New R_Exception
            ' loRtn starts as an empty list rather than Nothing, so it is never Nothing when
            ' getProductList fails to assign it.
            Dim loRtn As New List(Of getProductListResultDTO)
            Dim loCls As New OrderingSystemCLS

            Try
                loRtn = loCls.getProductList(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

        <OverrideAuthorization>
        <Route("getProductDetail")>
        <HttpPost()>
        Public Function getProductDetail(poPar As getProductDetailDTO) As getProductDetailResultDTO
            Dim loEx As New R_Exception
            ' The result starts as a new empty DTO, so a failed call leaves a blank object rather
            ' than Nothing until ThrowExceptionIfErrors runs.
            Dim loRtn As New getProductDetailResultDTO
            Dim loCls As New OrderingSystemCLS

            Try
                loRtn = loCls.getProductDetail(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function

        <Route("deleteProduct")>
        <HttpPost()>
        Public Sub deleteProduct(poPar As deleteProductDTO)
            Dim loEx As New R_Exception
            Dim loCls As New OrderingSystemCLS

            Try
                loCls.deleteProduct(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        <Route("insertProduct")>
        <HttpPost()>
        Public Sub insertProduct(poPar As insertProductDTO)
            Dim loEx As New R_Exception
            Dim loCls As New OrderingSystemCLS

            Try
                ' The insert has no return value here; anything generated by OrderingSystemCLS is
                ' not passed back to the caller.
                loCls.insertProduct(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        <Route("updateProduct")>
        <HttpPost()>
        Public Sub updateProduct(poPar As updateProductDTO)
            Dim loEx As New R_Exception
            Dim loCls As New OrderingSystemCLS

            Try
                loCls.updateProduct(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        <Route("updateProductProfitSharing")>
        <HttpPost()>
        Public Sub updateProductProfitSharing(poPar As updateProductProfitSharingDTO)
            Dim loEx As New R_Exception
            Dim loCls As New OrderingSystemCLS

            Try
                loCls.updateProductProfitSharing(poPar)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        <OverrideAuthorization>
        <Route("getAvailableProductList")>
        <HttpPost()>
        Public Function getAvailableProductList(poPar As getAvailableProductListDTO) As List(Of getAvailableProductListResultDTO)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getAvailableProductListResultDTO)
            Dim loCls As New OrderingSystemCLS

            Try
                ' The available-product list is returned as OrderingSystemCLS builds it, and it
                ' starts as an empty list like getProductList.
                loRtn = loCls.getAvailableProductList(poPar)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
    End Class
End Namespace
