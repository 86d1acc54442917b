Imports R_Common
Imports System.Web.Http
Imports PackageManagementBack = GalteLio

Namespace Controllers
    ''' <summary>
    ''' Web API controller whose POST endpoints under api/PMI00100 each build a fresh
    ''' PackageManagementCLS, pass the request DTO to the method of the same name, and return its
    ''' result. No state is kept between requests.
    ''' </summary>
    <RoutePrefix("api/PMI00100")>
    Public Class PMI00100Controller
        Inherits ApiController

#Region "Method"

        ''' <summary>
        ''' Gate checked before every business call in this controller. It returns True for each
        ''' call, so every guarded call runs. If it returned False, functions would hand back their
        ''' pre-built empty result and Subs would finish without doing anything, with no error
        ''' raised.
        ''' </summary>
        Private Function TokenValidate() As Boolean
            Return True
        End Function

#End Region

#Region "Method Package Category"

        ''' <summary>
        ''' Takes no body and returns the package category list produced by PackageManagementCLS.
        ''' </summary>
        <HttpPost>
        <Route("getPackageCategoriesList")>
        Public Function getPackageCategoriesList() As List(Of PackageManagementBack.getPackageCategoriesListResultDTO)
            ' Collects any exception from the business call instead of letting it escape the Try.
            ' ThrowExceptionIfErrors below is where a recorded failure reaches the caller, so the
            ' Return is reached only when nothing was added.
            Dim loEx As New R_Exception
            ' Starts as an empty list, so a skipped call returns an empty list rather than
            ' Nothing. The business result replaces it wholesale.
            Dim loResult As List(Of PackageManagementBack.getPackageCategoriesListResultDTO) = New List(Of PackageManagementBack.getPackageCategoriesListResultDTO)
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                ' Only the business call sits inside this If. When it is skipped, loResult keeps
                ' its initial value.
                If TokenValidate() Then
                    loResult = loClass.getPackageCategoriesList()
                End If

            Catch ex As Exception
                ' The exception is recorded, not rethrown, so control continues past End Try.
                loEx.Add(ex)
            End Try

            ' Must run after the Try ends and before Return, so a failure surfaces as an error
            ' rather than as the empty list from above.
            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

#End Region

#Region "Method Package In"

        ''' <summary>
        ''' Forwards the tenant filter in poPar and returns the matching package list, with the same
        ''' guard, collect and rethrow sequence as getPackageCategoriesList.
        ''' </summary>
        <HttpPost>
        <Route("getTenantPackageList")>
        Public Function getTenantPackageList(ByVal poPar As getTenantPackageListDTO) As List(Of PackageManagementBack.getTenantPackageListResultDTO)
            Dim loEx As New R_Exception
            Dim loResult As List(Of PackageManagementBack.getTenantPackageListResultDTO) = New List(Of PackageManagementBack.getTenantPackageListResultDTO)
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loResult = loClass.getTenantPackageList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Returns a single parameter object. If the guard is skipped, the caller gets a
        ''' default-constructed getSystemParameterResultDTO, not Nothing.
        ''' </summary>
        <HttpPost>
        <Route("getSystemParameter")>
        Public Function getSystemParameter(ByVal poPar As getSystemParameterDTO) As PackageManagementBack.getSystemParameterResultDTO
            Dim loEx As New R_Exception
            Dim loResult As New PackageManagementBack.getSystemParameterResultDTO
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loResult = loClass.getSystemParameter(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Buildings, floors and units are served by three separate endpoints. Each forwards its
        ''' own DTO and returns an empty list when the guard is skipped.
        ''' </summary>
        <HttpPost>
        <Route("getBuildingList")>
        Public Function getBuildingList(ByVal poPar As getBuildingListDTO) As List(Of PackageManagementBack.getBuildingListResultDTO)
            Dim loEx As New R_Exception
            Dim loResult As List(Of PackageManagementBack.getBuildingListResultDTO) = New List(Of PackageManagementBack.getBuildingListResultDTO)
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loResult = loClass.getBuildingList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        <HttpPost>
        <Route("getFloorList")>
        Public Function getFloorList(ByVal poPar As getFloorListDTO) As List(Of PackageManagementBack.getFloorListResultDTO)
            Dim loEx As New R_Exception
            Dim loResult As List(Of PackageManagementBack.getFloorListResultDTO) = New List(Of PackageManagementBack.getFloorListResultDTO)
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loResult = loClass.getFloorList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        <HttpPost>
        <Route("getUnitList")>
        Public Function getUnitList(ByVal poPar As getUnitListDTO) As List(Of PackageManagementBack.getUnitListResultDTO)
            Dim loEx As New R_Exception
            Dim loResult As List(Of PackageManagementBack.getUnitListResultDTO) = New List(Of PackageManagementBack.getUnitListResultDTO)
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loResult = loClass.getUnitList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Sub endpoints like this return no body. Success means no exception was recorded, and any
        ''' failure from the insert is rethrown after the Try.
        ''' </summary>
        <HttpPost>
        <Route("insertPackageIn")>
        Public Sub insertPackageIn(ByVal poPar As insertPackageInDTO)
            Dim loEx As New R_Exception
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    'panggil cls untuk proses insertnya
                    loClass.insertPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        ''' <summary>
        ''' Forwards poPar to proceedPackageIn. Whatever state change this makes is decided by
        ''' PackageManagementCLS, not here.
        ''' </summary>
        <HttpPost>
        <Route("proceedPackageIn")>
        Public Sub proceedPackageIn(ByVal poPar As proceedPackageInDTO)
            Dim loEx As New R_Exception
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loClass.proceedPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        ''' <summary>
        ''' Cancellation is forwarded unchanged; the controller checks nothing in poPar before the
        ''' call.
        ''' </summary>
        <HttpPost>
        <Route("cancelPackageIn")>
        Public Sub cancelPackageIn(ByVal poPar As cancelPackageInDTO)
            Dim loEx As New R_Exception
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loClass.cancelPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        ''' <summary>
        ''' Returns the priority incoming packages for the filter in poPar, or an empty list when
        ''' the guard is skipped.
        ''' </summary>
        <HttpPost>
        <Route("getPriorityPackageInList")>
        Public Function getPriorityPackageInList(ByVal poPar As getPriorityPackageInListDTO) As List(Of getPriorityPackageInListResultDTO)
            Dim loEx As New R_Exception
            Dim loResult As New List(Of getPriorityPackageInListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try

                If TokenValidate() Then
                    loResult = loClass.getPriorityPackageInList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Returns one package-in record's detail. A skipped guard yields a new, empty
        ''' getPackageInDetailResultDTO.
        ''' </summary>
        <HttpPost>
        <Route("getPackageInDetail")>
        Public Function getPackageInDetail(ByVal poPar As getPackageInDetailDTO) As getPackageInDetailResultDTO
            Dim loEx As New R_Exception
            Dim loResult As New getPackageInDetailResultDTO
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loResult = loClass.getPackageInDetail(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Sends the edited package-in data to modifyPackageIn. Nothing is returned, so the client
        ''' learns of a failure only through the rethrown exception.
        ''' </summary>
        <HttpPost>
        <Route("modifyPackageIn")>
        Public Sub modifyPackageIn(ByVal poPar As modifyPackageInDTO)
            Dim loEx As New R_Exception
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loClass.modifyPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        ''' <summary>
        ''' Forwards a completion request to completeFromCentralPackageIn and, like the other Subs,
        ''' reports failure only by exception.
        ''' </summary>
        <HttpPost>
        <Route("completeFromCentralPackageIn")>
        Public Sub completeFromCentralPackageIn(ByVal poPar As completeFromCentralPackageInDTO)
            Dim loEx As New R_Exception
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loClass.completeFromCentralPackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        ''' <summary>
        ''' Returns the object produced by getValidatePackageIn. Validation outcomes carried inside
        ''' that DTO are passed through as data; only thrown exceptions become errors here.
        ''' </summary>
        <HttpPost>
        <Route("getValidatePackageIn")>
        Public Function getValidatePackageIn(ByVal poPar As getValidatePackageInDTO) As getValidatePackageInResultDTO
            Dim loEx As New R_Exception
            Dim loResult As New getValidatePackageInResultDTO
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loResult = loClass.getValidatePackageIn(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

#End Region

#Region "Method Package Out"

        ''' <summary>
        ''' The Package Out endpoints (insert, proceed, cancel, priority list and detail) use the
        ''' same pattern: each is forwarded to the matching PackageManagementCLS method behind the
        ''' same guard.
        ''' </summary>
        <HttpPost>
        <Route("insertPackageOut")>
        Public Sub insertPackageOut(ByVal poPar As insertPackageOutDTO)
            Dim loEx As New R_Exception
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    'panggil cls untuk proses insertnya
                    loClass.insertPackageOut(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        <HttpPost>
        <Route("proceedPackageOut")>
        Public Sub proceedPackageOut(ByVal poPar As proceedPackageOutDTO)
            Dim loEx As New R_Exception
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loClass.proceedPackageOut(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        <HttpPost>
        <Route("cancelPackageOut")>
        Public Sub cancelPackageOut(ByVal poPar As cancelPackageOutDTO)
            Dim loEx As New R_Exception
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loClass.cancelPackageOut(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub

        ''' <summary>
        ''' An empty list is returned when the guard is skipped; otherwise the list comes straight
        ''' from getPriorityPackageOutList.
        ''' </summary>
        <HttpPost>
        <Route("getPriorityPackageOutList")>
        Public Function getPriorityPackageOutList(ByVal poPar As getPriorityPackageOutListDTO) As List(Of getPriorityPackageOutListResultDTO)
            Dim loEx As New R_Exception
            Dim loResult As New List(Of getPriorityPackageOutListResultDTO)
            Dim loClass As New PackageManagementCLS

            Try

                If TokenValidate() Then
                    loResult = loClass.getPriorityPackageOutList(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

        ''' <summary>
        ''' Returns the detail of one outgoing package: a default result DTO when the guard is
        ''' skipped, and a rethrown exception on failure.
        ''' </summary>
        <HttpPost>
        <Route("getPackageOutDetail")>
        Public Function getPackageOutDetail(ByVal poPar As getPackageOutDetailDTO) As getPackageOutDetailResultDTO
            Dim loEx As New R_Exception
            Dim loResult As New getPackageOutDetailResultDTO
            Dim loClass As New PackageManagementBack.PackageManagementCLS

            Try

                If TokenValidate() Then
                    loResult = loClass.getPackageOutDetail(poPar)
                End If

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loResult
        End Function

#End Region

    End Class
End Namespace
