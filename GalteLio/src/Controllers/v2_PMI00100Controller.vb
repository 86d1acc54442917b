Imports System.Web.Http
Imports R_Common
Namespace Controllers
    ''' <summary>
    ''' Exposes package-handling operations as POST endpoints under the api/v2_PMI00100 prefix, and
    ''' each action hands its request body straight to a new v2_PackageManagementCLS instance. The
    ''' operations cover the lookup lists (categories, tenants, buildings, floors, units, system
    ''' parameter), the package-in lifecycle (insert, proceed, cancel, modify, complete, bypass,
    ''' validate) and the package-out lifecycle. Every action follows one shape: build an
    ''' R_Exception collector, call TokenValidate, delegate to the business class inside a Try,
    ''' record any exception, then call ThrowExceptionIfErrors outside the Try. Actions share no
    ''' state, because the controller holds no fields and each request creates its own
    ''' business-class instance.
    ''' </summary>
    <RoutePrefix("api/v2_PMI00100")>
    Public Class v2_PMI00100Controller
        Inherits ApiController
        ''' <summary>
        ''' Gate that every action checks before delegating. It returns True unconditionally, so the
        ''' guarded call always runs and the default return values set before the Try are only seen
        ''' when the business call throws.
        ''' </summary>
        Private Function TokenValidate() As Boolean
            Return True
        End Function
        <Route("getPackageCategoriesList")>
        <HttpPost()>
        Public Function getPackageCategoriesList() As List(Of getPackageCategoriesListResultDTO)
            ' Collects exceptions from the Try block so they are all handled in one place after
            ' it.
            Dim loEx As New R_Exception
            ' Starts as an empty list rather than Nothing, so an exception in the business call
            ' still leaves the caller an empty list, not a null reference.
            Dim loRtn As New List(Of getPackageCategoriesListResultDTO)
            ' A new instance per request, so no data carries over between calls through this
            ' object.
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' The business class's list replaces the empty default entirely; no merging or
                    ' filtering happens here.
                    loRtn = loCls.getPackageCategoriesList()
                End If
            Catch ex As Exception
                ' The exception is stored, not rethrown here, so control moves on to
                ' ThrowExceptionIfErrors after the Try.
                loEx.Add(ex)
            End Try

            ' Runs outside the Try, so anything it raises reaches the Web API pipeline rather than
            ' this method's own Catch.
            loEx.ThrowExceptionIfErrors()
            ' Reached with the default empty list when the business call threw and
            ' ThrowExceptionIfErrors did not raise.
            Return loRtn
        End Function
        <Route("getTenantPackageList")>
        <HttpPost()>
        Public Function getTenantPackageList(poPar As getTenantPackageListDTO) As List(Of getTenantPackageListResultDTO)
            ' Same collect-then-check error pattern as the category list, here with the posted
            ' tenant filter passed through unchanged.
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getTenantPackageListResultDTO)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' poPar comes from model binding of the POST body and is passed on without any
                    ' checking in this controller.
                    loRtn = loCls.getTenantPackageList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getSystemParameter")>
        <HttpPost()>
        Public Function getSystemParameter(poPar As getSystemParameterDTO) As getSystemParameterResultDTO
            Dim loEx As New R_Exception
            ' A fresh result object, not Nothing, is the fallback if the business call throws.
            Dim loRtn As New getSystemParameterResultDTO
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' The system parameter lookup returns one object, and it replaces the fallback
                    ' created above.
                    loRtn = loCls.getSystemParameter(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getBuildingList")>
        <HttpPost()>
        Public Function getBuildingList(poPar As getBuildingListDTO) As List(Of getBuildingListResultDTO)
            ' Same shape as the other lookups: empty-list default, delegate, collect, check.
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getBuildingListResultDTO)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Building, floor and unit lists each take their own DTO and call a matching
                    ' method of the same name on the business class.
                    loRtn = loCls.getBuildingList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getFloorList")>
        <HttpPost()>
        Public Function getFloorList(poPar As getFloorListDTO) As List(Of getFloorListResultDTO)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getFloorListResultDTO)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Nothing here links the floor request to an earlier building result; any such
                    ' dependency is left to the business class and the caller.
                    loRtn = loCls.getFloorList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getUnitList")>
        <HttpPost()>
        Public Function getUnitList(poPar As getUnitListDTO) As List(Of getUnitListResultDTO)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getUnitListResultDTO)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Unit list delegation, using the same fallback and error flow as the building
                    ' and floor lists.
                    loRtn = loCls.getUnitList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("insertPackageIn")>
        <HttpPost()>
        Public Sub insertPackageIn(poPar As insertPackageInDTO)
            ' This Sub returns nothing, so success shows only as the absence of an error.
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS
            Try
                ' Builds one debug line from the posted fields and logs one of two literal markers
                ' depending on whether OPHOTO is set. If poPar is Nothing, the property access
                ' throws here, before delegation, and lands in the Catch below.
                Logger.Log.Debug("Package Controller inasert in start " + poPar.CBUILDING_ID + "," + poPar.CBUILDING_NAME + "," + poPar.CCREATE_BY + "," + poPar.CNOTE + "," + poPar.CPACKAGE_CATEGORY + "," + poPar.CPOSITION_NAME + _
                                 "," + poPar.CPROPERTY_ID + "," + poPar.CRECEIVER_NAME + "," + poPar.CUNIT_ID + "," + IIf(poPar.OPHOTO IsNot Nothing, "ada image", "ga ada image"))
                ' Only this insert action wraps its delegation with start and end log entries; the
                ' other actions do not log.
                If TokenValidate() Then
                    loCls.insertPackageIn(poPar)
                End If
                ' Logged only when the insert returns normally; if it throws, control jumps to the
                ' Catch and this entry is skipped.
                Logger.Log.Debug("Package Controller inasert in end ")
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        ''' <summary>
        ''' The attribute below makes Web API ignore authorization filters set at controller or
        ''' global level for this action. Apart from that and the missing log lines, it calls the
        ''' same insertPackageIn as the action above.
        ''' </summary>
        <Route("insertPackageInNonToken")>
        <HttpPost()>
        <System.Web.Http.OverrideAuthorization()>
        Public Sub insertPackageInNonToken(poPar As insertPackageInDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS

            Try

                If TokenValidate() Then
                    ' Uses the same business method and the same DTO type as insertPackageIn, so
                    ' both routes store packages identically.
                    loCls.insertPackageIn(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("proceedPackageIn")>
        <HttpPost()>
        Public Sub proceedPackageIn(poPar As proceedPackageInDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Moves a package-in record forward through the business class; any state
                    ' checks are done there, not here.
                    loCls.proceedPackageIn(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("cancelPackageIn")>
        <HttpPost()>
        Public Sub cancelPackageIn(poPar As cancelPackageInDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Cancellation is delegated as is; this controller does not check the record's
                    ' current state first.
                    loCls.cancelPackageIn(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("getPriorityPackageInList")>
        <HttpPost()>
        Public Function getPriorityPackageInList(poPar As getPriorityPackageInListDTO) As List(Of getPriorityPackageInListResultDTO)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getPriorityPackageInListResultDTO)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Priority list for package-in, with the usual empty-list fallback.
                    loRtn = loCls.getPriorityPackageInList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getPackageInDetail")>
        <HttpPost()>
        Public Function getPackageInDetail(poPar As getPackageInDetailDTO) As getPackageInDetailResultDTO_V2
            Dim loEx As New R_Exception
            ' The result type is the _V2 detail DTO, created up front as the fallback value.
            Dim loRtn As New getPackageInDetailResultDTO_V2
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Returns the single detail object built by the business class for the posted
                    ' key.
                    loRtn = loCls.getPackageInDetail(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("modifyPackageIn")>
        <HttpPost()>
        Public Sub modifyPackageIn(poPar As modifyPackageInDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Modification is passed through; success or failure is reported only through
                    ' the exception flow.
                    loCls.modifyPackageIn(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("completeFromCentralPackageIn")>
        <HttpPost()>
        Public Sub completeFromCentralPackageIn(poPar As completeFromCentralPackageInDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS
            Try
                If TokenValidate() Then
                    ' Completes a package-in through the central path of the business class.
                    loCls.completeFromCentralPackageIn(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("completeFromTowerPackageIn")>
        <HttpPost()>
        Public Sub completeFromTowerPackageIn(poPar As completeFromCentralPackageInDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS
            Try
                If TokenValidate() Then
                    ' Only the business method differs from the central route, so any difference
                    ' in effect lies inside v2_PackageManagementCLS.
                    loCls.completeFromTowerPackageIn(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("getValidatePackageIn")>
        <HttpPost()>
        Public Function getValidatePackageIn(poPar As getValidatePackageInDTO) As getValidatePackageInResultDTO
            Dim loEx As New R_Exception
            Dim loRtn As New getValidatePackageInResultDTO
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Validation returns a result object; a validation outcome reported in that
                    ' object reaches the caller as a normal response, not as an exception.
                    loRtn = loCls.getValidatePackageIn(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getValidateDetailPackageIn")>
        <HttpPost()>
        Public Function getValidateDetailPackageIn(poPar As getValidateDetailPackageInDTO) As getValidateDetailPackageInResultDTO
            Dim loEx As New R_Exception
            Dim loRtn As New getValidateDetailPackageInResultDTO
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Detail-level validation uses the same flow as getValidatePackageIn, with its
                    ' own request and result types.
                    loRtn = loCls.getValidateDetailPackageIn(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getPriorityPackageInTNList")>
        <HttpPost()>
        Public Function getPriorityPackageInTNList(poPar As getPriorityPackageInTNListDTO_V2) As List(Of getPriorityPackageInTNListResultDTO_V2)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getPriorityPackageInTNListResultDTO_V2)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' The TN, TW and CT priority lists each use their own _V2 request and result
                    ' types and call the business method with the matching name.
                    loRtn = loCls.getPriorityPackageInTNList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getPriorityPackageInTWList")>
        <HttpPost()>
        Public Function getPriorityPackageInTWList(poPar As getPriorityPackageInTWListDTO_V2) As List(Of getPriorityPackageInTWListResultDTO_V2)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getPriorityPackageInTWListResultDTO_V2)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' TW priority list for package-in, with the same empty-list fallback as the TN
                    ' list.
                    loRtn = loCls.getPriorityPackageInTWList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getPriorityPackageInCTList")>
        <HttpPost()>
        Public Function getPriorityPackageInCTList(poPar As getPriorityPackageInCTListDTO_V2) As List(Of getPriorityPackageInCTListResultDTO_V2)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getPriorityPackageInCTListResultDTO_V2)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' CT priority list for package-in, completing the three variants above.
                    loRtn = loCls.getPriorityPackageInCTList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("completePackageOutFromTower")>
        <HttpPost()>
        Public Sub completePackageOutFromTower(poPar As completePackageOutFromTowerDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS
            Try
                If TokenValidate() Then
                    ' Completes a package-out through the tower path; its request type is separate
                    ' from the package-in completion DTO.
                    loCls.completePackageOutFromTower(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("bypassManualPackageIn")>
        <HttpPost()>
        Public Sub bypassManualPackageIn(poPar As bypassManualPackageInDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS
            Try
                If TokenValidate() Then
                    ' The manual bypass for a package-in is passed to the business class
                    ' unchanged.
                    loCls.bypassManualPackageIn(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("bypassDiscardPackageIn")>
        <HttpPost()>
        Public Sub bypassDiscardPackageIn(poPar As bypassDiscardPackageInDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS
            Try
                If TokenValidate() Then
                    ' The discard bypass follows the same flow as the manual bypass but calls a
                    ' different business method with its own DTO.
                    loCls.bypassDiscardPackageIn(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("insertPackageOut")>
        <HttpPost()>
        Public Sub insertPackageOut(poPar As insertPackageOutDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Starts the package-out side; unlike insertPackageIn, no debug logging
                    ' surrounds this call.
                    loCls.insertPackageOut(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("proceedPackageOut")>
        <HttpPost()>
        Public Sub proceedPackageOut(poPar As proceedPackageOutDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Moves a package-out record forward, mirroring proceedPackageIn on the
                    ' outgoing side.
                    loCls.proceedPackageOut(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("cancelPackageOut")>
        <HttpPost()>
        Public Sub cancelPackageOut(poPar As cancelPackageOutDTO)
            Dim loEx As New R_Exception
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Package-out cancellation is delegated without any state check here, the same
                    ' as cancelPackageIn.
                    loCls.cancelPackageOut(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
        End Sub
        <Route("getPriorityPackageOutList")>
        <HttpPost()>
        Public Function getPriorityPackageOutList(poPar As getPriorityPackageOutListDTO) As List(Of getPriorityPackageOutListResultDTO)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getPriorityPackageOutListResultDTO)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' Priority list for package-out, with the same empty-list fallback as the
                    ' other list actions.
                    loRtn = loCls.getPriorityPackageOutList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getPackageOutDetail")>
        <HttpPost()>
        Public Function getPackageOutDetail(poPar As getPackageOutDetailDTO) As getPackageOutDetailResultDTO_V2
            Dim loEx As New R_Exception
            ' A _V2 detail object is the fallback, mirroring getPackageInDetail.
            Dim loRtn As New getPackageOutDetailResultDTO_V2
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    loRtn = loCls.getPackageOutDetail(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getPriorityPackageOutEXList")>
        <HttpPost()>
        Public Function getPriorityPackageOutEXList(poPar As getPriorityPackageOutEXListDTO_V2) As List(Of getPriorityPackageOutEXListResultDTO_V2)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getPriorityPackageOutEXListResultDTO_V2)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' The EX, TW and CT priority lists for package-out each pass their own _V2
                    ' request to the business method with the matching name.
                    loRtn = loCls.getPriorityPackageOutEXList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getPriorityPackageOutTWList")>
        <HttpPost()>
        Public Function getPriorityPackageOutTWList(poPar As getPriorityPackageOutTWListDTO_V2) As List(Of getPriorityPackageOutTWListResultDTO_V2)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getPriorityPackageOutTWListResultDTO_V2)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' TW priority list for package-out, following the EX list pattern.
                    loRtn = loCls.getPriorityPackageOutTWList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
        <Route("getPriorityPackageOutCTList")>
        <HttpPost()>
        Public Function getPriorityPackageOutCTList(poPar As getPriorityPackageOutCTListDTO_V2) As List(Of getPriorityPackageOutCTListResultDTO_V2)
            Dim loEx As New R_Exception
            Dim loRtn As New List(Of getPriorityPackageOutCTListResultDTO_V2)
            Dim loCls As New v2_PackageManagementCLS

            Try
                If TokenValidate() Then
                    ' CT priority list for package-out; as in every action, the result only
                    ' reaches the caller after the error check below.
                    loRtn = loCls.getPriorityPackageOutCTList(poPar)
                End If
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            ' As in the other actions, this error check is the only point where collected
            ' business-layer exceptions can surface.
            loEx.ThrowExceptionIfErrors()
            Return loRtn
        End Function
    End Class
End Namespace
