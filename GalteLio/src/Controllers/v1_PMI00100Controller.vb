Imports System.Web.Http
Imports R_Common

Namespace Controllers
    ''' <summary>
    ''' Every action below is reached only by POST under this prefix plus its own Route name, so
    ''' reads such as lists and details also take their filters from the request body rather than
    ''' the query string; for example, the building list is requested by posting a
    ''' getBuildingListDTO to api/v1_PMI00100/getBuildingList.
    ''' </summary>
    <RoutePrefix("api/v1_PMI00100")>
    Public Class v1_PMI00100Controller
        Inherits ApiController

        ''' <summary>
        ''' Each action checks this before calling PackageManagementCLS. It returns True without
        ''' looking at the request, so the guarded branch in every action is entered on each call.
        ''' </summary>
        Private Function TokenValidate() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Unlike every other action here, this one binds no body parameter and asks
        ''' PackageManagementCLS for the category list with nothing to filter by.
        ''' </summary>
        <Route("getPackageCategoriesList")>
        <HttpPost>
        Public Function getPackageCategoriesList() As List(Of getPackageCategoriesListResultDTO)

            ' R_Exception gathers failures rather than letting them leave the method at once; the
            ' call to ThrowExceptionIfErrors after the Try turns a gathered error into the
            ' response, so the Return is reached only when nothing was added.
            Dim loEx As New R_Common.R_Exception
            ' Starts as an empty list, so the caller gets an empty collection rather than Nothing
            ' whenever the guarded branch is not entered.
            Dim loRtn As New List(Of getPackageCategoriesListResultDTO)
            ' A fresh PackageManagementCLS is made for each request and none is held on the
            ' controller, so no state is carried from one call to the next.
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    ' The business class's list replaces the empty default; if that method returns
                    ' Nothing, Nothing is what gets serialised back.
                    loRtn = loClass.getPackageCategoriesList()
                End If

            Catch ex As Exception
                ' Catching the base Exception routes any failure from the business class, whatever
                ' its type, through R_Exception instead of letting it escape directly.
                loEx.Add(ex)
            End Try

            ' This must stay before the Return; without it a failed lookup would hand back the
            ' empty default list as though the query had succeeded with no rows.
            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' poPar is bound from the POST body and passed on unchanged; the controller checks none of
        ''' its fields, so any filtering or validation of the tenant request rests with
        ''' PackageManagementCLS.
        ''' </summary>
        <Route("getTenantPackageList")>
        <HttpPost>
        Public Function getTenantPackageList(poPar As getTenantPackageListDTO) As List(Of getTenantPackageListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getTenantPackageListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getTenantPackageList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' Single-object result rather than a list: the default is a new empty
        ''' getSystemParameterResultDTO, which is what the caller sees if the business call is
        ''' skipped.
        ''' </summary>
        <Route("getSystemParameter")>
        <HttpPost>
        Public Function getSystemParameter(poPar As getSystemParameterDTO) As getSystemParameterResultDTO

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New getSystemParameterResultDTO
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    ' The business class's object replaces the default wholesale; no field of the
                    ' empty DTO is merged into it.
                    loRtn = loClass.getSystemParameter(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' getBuildingList, getFloorList and getUnitList each forward their own DTO type to the
        ''' PackageManagementCLS method of the same name. The controller links none of them, so any
        ''' use of one result to build the next request is left to the client.
        ''' </summary>
        <Route("getBuildingList")>
        <HttpPost>
        Public Function getBuildingList(poPar As getBuildingListDTO) As List(Of getBuildingListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getBuildingListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getBuildingList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' Same collect-then-throw pattern as the building list; only the DTO types and the
        ''' delegated method differ.
        ''' </summary>
        <Route("getFloorList")>
        <HttpPost>
        Public Function getFloorList(poPar As getFloorListDTO) As List(Of getFloorListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getFloorListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getFloorList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' The unit list follows the same path: an empty default list, one delegated call, then
        ''' ThrowExceptionIfErrors before returning.
        ''' </summary>
        <Route("getUnitList")>
        <HttpPost>
        Public Function getUnitList(poPar As getUnitListDTO) As List(Of getUnitListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getUnitListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getUnitList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' A Sub action: on success Web API sends an empty response, and on failure
        ''' ThrowExceptionIfErrors raises the gathered error, so the HTTP outcome is the only thing
        ''' the client can inspect.
        ''' </summary>
        <Route("insertPackageIn")>
        <HttpPost>
        Public Sub insertPackageIn(poPar As insertPackageInDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loClass.insertPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            ' With no return value, this call is the sole way a failed insert reaches the caller;
            ' removing it would make every insert look successful.
            loEx.ThrowExceptionIfErrors()

        End Sub

        ''' <summary>
        ''' The controller enforces no order among insertPackageIn, proceedPackageIn,
        ''' cancelPackageIn, modifyPackageIn and the complete actions; any required sequence or
        ''' state check for a package must be made inside PackageManagementCLS.
        ''' </summary>
        <Route("proceedPackageIn")>
        <HttpPost>
        Public Sub proceedPackageIn(poPar As proceedPackageInDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loClass.proceedPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Sub

        ''' <summary>
        ''' Cancellation is delegated like the other writes, and its failures surface only through
        ''' ThrowExceptionIfErrors below.
        ''' </summary>
        <Route("cancelPackageIn")>
        <HttpPost>
        Public Sub cancelPackageIn(poPar As cancelPackageInDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loClass.cancelPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Sub

        ''' <summary>
        ''' Returns the list straight from PackageManagementCLS; the controller applies no extra
        ''' sorting or paging, so the order the caller sees is whatever the business method
        ''' produced.
        ''' </summary>
        <Route("getPriorityPackageInList")>
        <HttpPost>
        Public Function getPriorityPackageInList(poPar As getPriorityPackageInListDTO) As List(Of getPriorityPackageInListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getPriorityPackageInListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getPriorityPackageInList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' Detail lookup for a single package-in record; an empty getPackageInDetailResultDTO is
        ''' the default if the business call is not made.
        ''' </summary>
        <Route("getPackageInDetail")>
        <HttpPost>
        Public Function getPackageInDetail(poPar As getPackageInDetailDTO) As getPackageInDetailResultDTO

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New getPackageInDetailResultDTO
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getPackageInDetail(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' Modification goes straight through to PackageManagementCLS with the body as received.
        ''' </summary>
        <Route("modifyPackageIn")>
        <HttpPost>
        Public Sub modifyPackageIn(poPar As modifyPackageInDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loClass.modifyPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Sub

        ''' <summary>
        ''' Both complete actions take completeFromCentralPackageInDTO, so clients send the same
        ''' body shape to either route; only the PackageManagementCLS method called differs.
        ''' </summary>
        <Route("completeFromCentralPackageIn")>
        <HttpPost>
        Public Sub completeFromCentralPackageIn(poPar As completeFromCentralPackageInDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loClass.completeFromCentralPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Sub

        ''' <summary>
        ''' Shares its parameter type with completeFromCentralPackageIn above but calls
        ''' completeFromTowerPackageIn on the business class.
        ''' </summary>
        <Route("completeFromTowerPackageIn")>
        <HttpPost>
        Public Sub completeFromTowerPackageIn(poPar As completeFromCentralPackageInDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loClass.completeFromTowerPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Sub

        ''' <summary>
        ''' The validation outcome comes back inside a result DTO; only an exception thrown by the
        ''' business class becomes an error response through R_Exception.
        ''' </summary>
        <Route("getValidatePackageIn")>
        <HttpPost>
        Public Function getValidatePackageIn(poPar As getValidatePackageInDTO) As getValidatePackageInResultDTO

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New getValidatePackageInResultDTO
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getValidatePackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' As with getValidatePackageIn, the detail check returns its verdict in a result object
        ''' rather than as an error.
        ''' </summary>
        <Route("getValidateDetailPackageIn")>
        <HttpPost>
        Public Function getValidateDetailPackageIn(poPar As getValidateDetailPackageInDTO) As getValidateDetailPackageInResultDTO

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New getValidateDetailPackageInResultDTO
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getValidateDetailPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' getPriorityPackageInTNList, getPriorityPackageInTWList and getPriorityPackageInCTList
        ''' each have their own parameter and result types and map one-to-one onto the
        ''' PackageManagementCLS method of the same name.
        ''' </summary>
        <Route("getPriorityPackageInTNList")>
        <HttpPost>
        Public Function getPriorityPackageInTNList(poPar As getPriorityPackageInTNListDTO) As List(Of getPriorityPackageInTNListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getPriorityPackageInTNListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getPriorityPackageInTNList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' Same delegation as the TN list; the result type is separate, so the two lists cannot be
        ''' swapped on the client.
        ''' </summary>
        <Route("getPriorityPackageInTWList")>
        <HttpPost>
        Public Function getPriorityPackageInTWList(poPar As getPriorityPackageInTWListDTO) As List(Of getPriorityPackageInTWListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getPriorityPackageInTWListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getPriorityPackageInTWList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' The CT variant completes the set of three package-in list routes, each built on the same
        ''' pattern.
        ''' </summary>
        <Route("getPriorityPackageInCTList")>
        <HttpPost>
        Public Function getPriorityPackageInCTList(poPar As getPriorityPackageInCTListDTO) As List(Of getPriorityPackageInCTListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getPriorityPackageInCTListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getPriorityPackageInCTList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' The package-out writes mirror the package-in ones: each is a Sub whose only failure
        ''' signal is the exception raised by ThrowExceptionIfErrors.
        ''' </summary>
        <Route("insertPackageOut")>
        <HttpPost>
        Public Sub insertPackageOut(poPar As insertPackageOutDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loClass.insertPackageOut(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Sub

        ''' <summary>
        ''' Proceeding an outgoing package is delegated with the body unchanged; the controller does
        ''' not check that an insert came first.
        ''' </summary>
        <Route("proceedPackageOut")>
        <HttpPost>
        Public Sub proceedPackageOut(poPar As proceedPackageOutDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loClass.proceedPackageOut(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Sub

        ''' <summary>
        ''' Cancellation of an outgoing package; like cancelPackageIn, it returns no data on
        ''' success.
        ''' </summary>
        <Route("cancelPackageOut")>
        <HttpPost>
        Public Sub cancelPackageOut(poPar As cancelPackageOutDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loClass.cancelPackageOut(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

        End Sub

        ''' <summary>
        ''' Package-out list, passed back in the order PackageManagementCLS gives it; the default is
        ''' an empty list.
        ''' </summary>
        <Route("getPriorityPackageOutList")>
        <HttpPost>
        Public Function getPriorityPackageOutList(poPar As getPriorityPackageOutListDTO) As List(Of getPriorityPackageOutListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getPriorityPackageOutListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getPriorityPackageOutList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' Detail lookup for one outgoing package, defaulting to an empty result DTO.
        ''' </summary>
        <Route("getPackageOutDetail")>
        <HttpPost>
        Public Function getPackageOutDetail(poPar As getPackageOutDetailDTO) As getPackageOutDetailResultDTO

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New getPackageOutDetailResultDTO
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getPackageOutDetail(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' getPriorityPackageOutEXList, getPriorityPackageOutTWList and getPriorityPackageOutCTList
        ''' each bind their own DTO and call the PackageManagementCLS method of the same name.
        ''' </summary>
        <Route("getPriorityPackageOutEXList")>
        <HttpPost>
        Public Function getPriorityPackageOutEXList(poPar As getPriorityPackageOutEXListDTO) As List(Of getPriorityPackageOutEXListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getPriorityPackageOutEXListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getPriorityPackageOutEXList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' The TW out-list follows the same empty-default, delegate, then ThrowExceptionIfErrors
        ''' order as the EX list above.
        ''' </summary>
        <Route("getPriorityPackageOutTWList")>
        <HttpPost>
        Public Function getPriorityPackageOutTWList(poPar As getPriorityPackageOutTWListDTO) As List(Of getPriorityPackageOutTWListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getPriorityPackageOutTWListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getPriorityPackageOutTWList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function

        ''' <summary>
        ''' This is the last route in the class; like every list action here, a failure reaches the
        ''' client as an exception rather than as an empty list.
        ''' </summary>
        <Route("getPriorityPackageOutCTList")>
        <HttpPost>
        Public Function getPriorityPackageOutCTList(poPar As getPriorityPackageOutCTListDTO) As List(Of getPriorityPackageOutCTListResultDTO)

            Dim loEx As New R_Common.R_Exception
            Dim loRtn As New List(Of getPriorityPackageOutCTListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try
                If TokenValidate() = True Then
                    loRtn = loClass.getPriorityPackageOutCTList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn

        End Function


    End Class
End Namespace
