Imports System.Configuration
Imports System.Data.Common
Imports System.Transactions
Imports R_Common
Imports R_BackEnd
Imports R_Storage
Imports R_StorageCommon

''' <summary>
''' Data access for the parcel desk. Each public member opens its own connection and runs one stored
''' procedure. The write paths add photo storage steps. Every error goes into an R_Exception, the
''' connection is released in Finally, and only then is anything thrown. Every call reads the
''' AppSettings key USE_LOG and compares it with "1". That key must exist: ToString on a missing
''' value throws, including inside the Catch blocks, where the new exception replaces the one being
''' handled.
''' </summary>
Public Class v2_PackageManagementCLS
    ''' <summary>
    ''' Read from the AppSettings key CCOMPANY_ID each time an instance is created. If the key is
    ''' missing, ToString throws and the instance cannot be built. It is the first positional
    ''' argument of every procedure call below.
    ''' </summary>
    Public VAR_CCOMPANY_ID As String = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString
    ''' <summary>
    ''' Reference number and position name returned by the procedures that create or advance a
    ''' parcel. This pair is the storage business key (CKEY01, CKEY02) and the WHERE key of the
    ''' CSTORAGE_ID update. Taking both from the procedure result keeps the file and the detail row
    ''' pointing at each other.
    ''' </summary>
    Public Class RefNoandPosNameDTO
        ''' <summary>
        ''' Set from the row that a write procedure returns, and only read afterwards. A Nothing or
        ''' blank value is passed on unchanged into the file name, CKEY01 and the WHERE clause. The
        ''' exception is insertPackageOut, which turns blanks into "" first.
        ''' </summary>
        Public Property CREFERENCE_NO As String
        ''' <summary>
        ''' This comes from the procedure result, not from poPar, so it can differ from the
        ''' CPOSITION_NAME the caller sent. It becomes CKEY02 and the second column of the
        ''' CSTORAGE_ID update.
        ''' </summary>
        Public Property CPOSITION_NAME As String
    End Class
    ''' <summary>
    ''' The procedure takes no arguments, so even the company ID is not passed. If the query fails,
    ''' loResult stays Nothing, but ThrowExceptionIfErrors throws before the Return, so a failed
    ''' call never returns Nothing.
    ''' </summary>
    Public Function getPackageCategoriesList() As List(Of getPackageCategoriesListResultDTO)

        ' Collects every failure of this call. Nothing is thrown from inside the Try, so the error
        ' reaches the caller only through ThrowExceptionIfErrors at the end.
        Dim loEx As New R_Exception
        ' Declared without New. When the query throws, it stays unassigned, but that path throws
        ' before the Return.
        Dim loResult As List(Of getPackageCategoriesListResultDTO)
        Dim loRtn As getPackageCategoriesListResultDTO
        Dim loRes As List(Of getPackageCategoriesListResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loResultEx As New RSP_PM_GET_PACKAGE_CATEGORIESResources.Resources_Dummy_Class()
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        ' The empty name is passed unchanged to GetConnection. Which database it selects is
        ' decided by R_Db.
        Dim lcCon As String = ""


        ' Runs before the Try. If getting the connection throws, the exception leaves the method
        ' directly: it is not collected in loEx, and the Finally below is not yet in effect.
        loConn = loDb.GetConnection(lcCon)

        Try

            ' R_SP_Init_Exception before the procedure and R_SP_Get_Exception after it are paired
            ' on the same connection in every call of this class.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' No arguments follow the procedure name. The trailing space in the text has no effect
            ' on the call.
            lcQuery = "EXECUTE RSP_PM_GET_PACKAGE_CATEGORIES "

            Try
                ' The inner Try keeps a query failure from skipping the R_SP_Get_Exception step,
                ' so both the .NET exception and that step's result end up in loEx.
                loResult = loDb.SqlExecObjectQuery(Of getPackageCategoriesListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                ' The failure is only recorded here, so the log step and the R_SP_Get_Exception
                ' read still run on the same connection.
                loEx.Add(ex)
            End Try

            ' Logged after the call, so the query text is written even when it failed.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                ' Writes the exact text that was executed, including any escaped quotes.
                Logger.Log.Debug(lcQuery)
            End If
            ' Must run before Finally closes loConn, because it reads the procedure's error state
            ' through that connection.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' The exception is logged here at Error level and then added to loEx. The caller sees
            ' it later, after cleanup, wrapped in the R_Exception.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Catches failures outside the inner Try, such as R_SP_Init_Exception, the USE_LOG
            ' read or R_SP_Get_Exception itself.
            loEx.Add(ex)
        Finally
            ' Cleanup is guarded. Close is called only when the connection is not already closed,
            ' and Dispose follows either way.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                ' Cleared so that the local no longer refers to the disposed connection.
                loConn = Nothing
            End If
        End Try

        ' Thrown after Finally, so the connection is released before the caller sees the error.
        loEx.ThrowExceptionIfErrors()

        ' Reached only when ThrowExceptionIfErrors found nothing, so this is the list the query
        ' produced.
        Return loResult
    End Function
    ''' <summary>
    ''' Filters by property, building, unit, position name and package type. The arguments are
    ''' positional, so their order here is the procedure's parameter order.
    ''' </summary>
    Public Function getTenantPackageList(ByVal poPar As getTenantPackageListDTO) As List(Of getTenantPackageListResultDTO)

        ' Holds errors from the query, the procedure's own error state and any unexpected failure.
        ' All of them are thrown together after Finally.
        Dim loEx As New R_Exception
        ' Assigned only by the query. Every path that leaves it unassigned has added an error to
        ' loEx first.
        Dim loResult As List(Of getTenantPackageListResultDTO)
        Dim loRtn As getTenantPackageListResultDTO
        Dim loRes As List(Of getTenantPackageListResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try, as in getPackageCategoriesList. A connection failure here goes
        ' straight to the caller without passing through loEx.
        loConn = loDb.GetConnection(lcCon)
        Dim loResultEx As New RSP_PM_GET_TENANT_PACKAGE_LISTResources.Resources_Dummy_Class()

        Try

            ' Paired with the R_SP_Get_Exception call at the end of this Try, and both use loConn.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' A field that is Nothing is sent as '', not NULL.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_TENANT_PACKAGE_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID), EscapeSql(poPar.CUNIT_ID), EscapeSql(poPar.CPOSITION_NAME), EscapeSql(poPar.CPACKAGE_TYPE))

            ' Example: company C1, property P1, building B1, unit 1203, position Lobby and no
            ' package type expand to the arguments 'C1','P1','B1','1203','Lobby','' in that order.
            ' An empty filter is still sent as a quoted empty string.
            Try
                ' Each returned row is mapped to getTenantPackageListResultDTO by
                ' SqlExecObjectQuery.
                loResult = loDb.SqlExecObjectQuery(Of getTenantPackageListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded only, so the procedure's error state is still collected below.
                loEx.Add(ex)
            End Try

            ' Logged whether or not the query succeeded, because the inner Try has already
            ' absorbed any failure.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Read after the query on the same open connection. Finally closes loConn only after
            ' this.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Logs failures outside the inner Try before they are collected.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Added alongside anything already in loEx, so one R_Exception can carry several
            ' errors.
            loEx.Add(ex)
        Finally
            ' The same guarded close-and-dispose as in every method of this class.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                ' The local is cleared after disposal.
                loConn = Nothing
            End If
        End Try

        ' Throws here, after the connection is released, whenever any step collected an error.
        loEx.ThrowExceptionIfErrors()

        ' On success, this is the mapped list of tenant parcels for the filters sent.
        Return loResult
    End Function
    ''' <summary>
    ''' Returns the first row for the property, or Nothing when the procedure returns none.
    ''' </summary>
    Public Function getSystemParameter(ByVal poPar As getSystemParameterDTO) As getSystemParameterResultDTO
        ' Collects errors from connection, query and procedure state. It is thrown only after
        ' Finally has run.
        Dim loEx As New R_Exception
        ' The FirstOrDefault below replaces this instance when the query runs. When the query
        ' throws, the error in loEx stops the method before the Return, so this New instance is
        ' never returned.
        Dim loResult As New getSystemParameterResultDTO
        Dim loRtn As getSystemParameterResultDTO
        Dim loRes As List(Of getSystemParameterResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        ' Declared without New. It is created inside the Try, unlike in the list methods.
        Dim loDb As R_Db
        ' Stays Nothing if the R_Db constructor or GetConnection throws, which is why Finally
        ' tests it before use.
        Dim loConn As DbConnection
        Dim loCmd As DbCommand

        Try


            ' Because R_Db is created inside the Try, a constructor failure is collected in loEx
            ' instead of escaping directly.
            loDb = New R_Db()
            ' Passes "" directly, the same value other methods keep in lcCon.
            loConn = loDb.GetConnection("")
            R_ExternalException.R_SP_Init_Exception(loConn)

            ' This procedure receives one argument, and VAR_CCOMPANY_ID is not sent. Example:
            ' property P1 gives EXECUTE RSP_PM_GET_SYSTEM_PARAMETER 'P1', and a Nothing property
            ' gives ''.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_SYSTEM_PARAMETER '{0}'", EscapeSql(poPar.CPROPERTY_ID))

            Try
                ' FirstOrDefault replaces the New instance from the declaration, so an empty
                ' result gives Nothing rather than an empty DTO.
                loResult = loDb.SqlExecObjectQuery(Of getSystemParameterResultDTO)(lcQuery, loConn, False).FirstOrDefault
            Catch ex As Exception
                ' Recorded only, so the procedure's error state below is still read.
                loEx.Add(ex)
            End Try

            ' Here the error state is read before the query is logged. The order does not change
            ' what ends up in loEx.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            ' The query text is logged after the procedure's state is collected.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            ' Logged before being collected, so the log holds it even though the caller only sees
            ' it later.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Catches failures outside the inner Try, including GetConnection and
            ' R_SP_Init_Exception.
            loEx.Add(ex)
        Finally
            ' Needed because loConn can be Nothing here when the connection was never obtained.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' A failed query always added an error above, so reaching the Return means the query ran.
        loEx.ThrowExceptionIfErrors()

        ' Nothing when the procedure returned no row for this property, so callers check for
        ' Nothing before reading fields.
        Return loResult
    End Function
    ''' <summary>
    ''' Lists buildings of one property for the configured company.
    ''' </summary>
    Public Function getBuildingList(ByVal poPar As getBuildingListDTO) As List(Of getBuildingListResultDTO)

        ' Collects every error of this call for a single throw after cleanup.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getBuildingListResultDTO)
        Dim loRtn As getBuildingListResultDTO
        Dim loRes As List(Of getBuildingListResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try, so a failure here is not collected in loEx.
        loConn = loDb.GetConnection(lcCon)
        Dim loResultEx As New RSP_PM_GET_BUILDING_LISTResources.Resources_Dummy_Class()

        Try

            ' Starts the error tracking that R_SP_Get_Exception reads at the end of the Try.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Example: company C1 and property P1 give EXECUTE RSP_PM_GET_BUILDING_LIST 'C1','P1'.
            ' A property of Nothing is sent as ''.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_BUILDING_LIST 
                         '{0}'
                        ,'{1}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID))

            Try
                ' The rows are mapped to getBuildingListResultDTO. When the call throws, loResult
                ' is left unassigned.
                loResult = loDb.SqlExecObjectQuery(Of getBuildingListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded only. The method continues so the procedure state is still collected.
                loEx.Add(ex)
            End Try

            ' The text is logged after execution, whatever its outcome.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Collected before Finally closes the connection it reads from.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Outer-catch logging for failures outside the inner Try.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Combined with any earlier errors in the same R_Exception.
            loEx.Add(ex)
        Finally
            ' Close is skipped when the connection is already closed, and Dispose runs in both
            ' cases.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                ' The local is cleared after disposal.
                loConn = Nothing
            End If
        End Try

        ' Throws here when any step failed, after the connection has been released.
        loEx.ThrowExceptionIfErrors()

        ' The building list for the property, returned only on success.
        Return loResult
    End Function
    ''' <summary>
    ''' Lists floors of one building. The arguments are company, property and building, in that
    ''' order.
    ''' </summary>
    Public Function getFloorList(ByVal poPar As getFloorListDTO) As List(Of getFloorListResultDTO)

        ' Gathers all errors of this call for one throw at the end.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getFloorListResultDTO)
        Dim loRtn As getFloorListResultDTO
        Dim loRes As List(Of getFloorListResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try. A failure here bypasses loEx.
        loConn = loDb.GetConnection(lcCon)
        Dim loResultEx As New RSP_PM_GET_FLOOR_LISTResources.Resources_Dummy_Class()

        Try

            ' Paired with the R_SP_Get_Exception call further down, on the same connection.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Example: company C1, property P1 and building B1 give 'C1','P1','B1'. Sending the
            ' floor filters in another order would shift every argument one place.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_FLOOR_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID))

            Try
                ' The floor rows are mapped by SqlExecObjectQuery. On failure, loResult stays
                ' unassigned and loEx holds the cause.
                loResult = loDb.SqlExecObjectQuery(Of getFloorListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Only recorded, so the procedure's error state is still collected.
                loEx.Add(ex)
            End Try

            ' The query text is logged whether the call succeeded or not.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Read while loConn is still open, before Finally runs.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Logs any failure outside the inner Try.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Added to whatever loEx already holds.
            loEx.Add(ex)
        Finally
            ' The guarded close and dispose used across the class.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                ' The reference is cleared after disposal.
                loConn = Nothing
            End If
        End Try

        ' Raises every collected error at once, after cleanup.
        loEx.ThrowExceptionIfErrors()

        ' The floors of the requested building.
        Return loResult
    End Function
    ''' <summary>
    ''' Lists units of one floor. The arguments are company, property, building and floor, in that
    ''' order.
    ''' </summary>
    Public Function getUnitList(ByVal poPar As getUnitListDTO) As List(Of getUnitListResultDTO)

        ' Error collector for this call.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getUnitListResultDTO)
        Dim loRtn As getUnitListResultDTO
        Dim loRes As List(Of getUnitListResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained outside the Try. A failure here is not collected in loEx.
        loConn = loDb.GetConnection(lcCon)
        Dim loResultEx As New RSP_PM_GET_UNIT_LISTResources.Resources_Dummy_Class()

        Try

            ' Starts the error tracking that is read after the query.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Example: company C1, property P1, building B1 and floor F12 give
            ' 'C1','P1','B1','F12'. An empty floor ID is sent as ''.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_UNIT_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID), EscapeSql(poPar.CFLOOR_ID))

            Try
                ' Rows are mapped to getUnitListResultDTO, and loResult stays unassigned when this
                ' throws.
                loResult = loDb.SqlExecObjectQuery(Of getUnitListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded only, so execution continues to the state check.
                loEx.Add(ex)
            End Try

            ' The query is logged after it ran, regardless of outcome.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Collected before the connection is closed in Finally.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Logs unexpected failures in the outer block.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Adds the failure to any already collected.
            loEx.Add(ex)
        Finally
            ' Close only when the connection is open, then always Dispose.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                ' The local is cleared after disposal.
                loConn = Nothing
            End If
        End Try

        ' Thrown after cleanup when anything failed.
        loEx.ThrowExceptionIfErrors()

        ' The units of the requested floor.
        Return loResult
    End Function
    ''' <summary>
    ''' Records one incoming parcel inside a TransactionScope. The procedure creates the row and
    ''' returns its reference number, an optional photo is stored, and the row's CSTORAGE_ID is set.
    ''' The reference number is not returned to the caller.
    ''' </summary>
    Public Sub insertPackageIn(ByVal poPar As insertPackageInDTO)

        ' Shared by the inner Try blocks, the outer Catch and both Exit Try checks. Its Haserror
        ' flag decides whether Complete is reached.
        Dim loEx As New R_Exception
        Dim loResult As List(Of insertPackageInResultDTO)
        Dim loRtn As RefNoandPosNameDTO
        Dim loRes As List(Of insertPackageInResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained before the TransactionScope is created and before the Try. A failure here
        ' reaches the caller directly.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_INSERT_PACKAGE_INResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean
        ' Receives the ID written to CSTORAGE_ID. It is reset to "" again before it is used.
        Dim lcStorageID As String = ""

        Try
            ' Anything thrown inside the Using leaves Complete uncalled, so the scope rolls back
            ' the parcel row. Errors caught by the inner Try blocks are only added to loEx: later
            ' steps still run and Complete is still reached, and those errors are thrown only
            ' after the scope is disposed.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Called inside the scope, just before the insert procedure whose error state it
                ' tracks.
                R_ExternalException.R_SP_Init_Exception(loConn)
                ' Replaced by the setup lookup only when a photo is sent. Otherwise this instance
                ' is never read.
                Dim loParamSetvar = New StorageSetupDTO
                ' Must not be Nothing when the StorageId test below runs, because only the photo
                ' branch reassigns it.
                Dim loStorageResult As R_SaveResult = New R_SaveResult()
                'proses insert pmt package in
                lcQuery = String.Format("EXECUTE RSP_PM_INSERT_PACKAGE_IN
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'
                        ,'{8}'
                        ,'{9}'" _
                                        , VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CPOSITION_NAME) _
                                        , EscapeSql(poPar.CBUILDING_NAME) _
                                        , EscapeSql(poPar.CPACKAGE_CATEGORY) _
                                        , EscapeSql(poPar.CRECEIVER_NAME) _
                                        , EscapeSql(poPar.CNOTE) _
                                        , EscapeSql(poPar.CCREATE_BY))

                ' In this method the text is logged before execution, so it is in the log even
                ' when the call then throws.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Stays "" if the query throws. If the procedure returns no row, FirstOrDefault
                ' gives Nothing, which is sent as '' in the update and the business key.
                Dim lcRefNo As String = ""
                Try
                    ' Reads the procedure result as strings and keeps the first. If several rows
                    ' come back, only the first value is used as the reference number.
                    lcRefNo = loDb.SqlExecObjectQuery(Of String)(lcQuery, loConn, False).FirstOrDefault
                Catch ex As Exception
                    ' Recorded and logged here, because this failure never reaches the outer
                    ' Catch.
                    loEx.Add(ex)
                    If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                        Logger.Log.Error(ex)
                    End If
                End Try

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Exit Try also leaves the Using block. The scope is disposed without Complete, so
                ' the inserted row is rolled back and the photo and update steps are skipped. The
                ' collected errors are thrown at the end.
                If loEx.Haserror Then Exit Try
                ' R_SP_Get_Exception is called a second time only to log its result. The error
                ' itself was already added to loEx by the previous call.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Error(R_ExternalException.R_SP_Get_Exception(loConn))
                End If


                ' With no photo, storage is skipped entirely and the update below sets CSTORAGE_ID
                ' to ''.
                If poPar.OPHOTO IsNot Nothing Then

                    Dim lcCompanyId As String = ""
                    ' Same AppSettings key as VAR_CCOMPANY_ID, read again.
                    lcCompanyId = ConfigurationManager.AppSettings("CCOMPANY_ID").ToString

                    '****************************Add Parameter******************************
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = " & "'" & lcCompanyId & "' ")

                    ' The storage setup query is logged like the procedure call.
                    If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                        Logger.Log.Debug(lcQuery)
                    End If
                    ' If STORAGE_DATA_SETUP has no row for the company, this is Nothing and the
                    ' photo is not stored, without any error. CSTORAGE_ID is then written as ''.
                    loParamSetvar = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault

                    'storage
                    If loParamSetvar IsNot Nothing Then
                        ' The connection is closed across the storage call and reopened after it,
                        ' because the CSTORAGE_ID update below runs on it again. If the storage
                        ' call throws, the connection is left closed, and the State check in
                        ' Finally accounts for that.
                        loConn.Close()

                        '***********************************************************************
                        Dim loStorageType As R_EStorageType
                        Dim loProvider As R_EProviderForCloudStorage
                        ' "0" stores the photo in the database and "1" in cloud storage.
                        ' loProvider is assigned only on the cloud branch and otherwise keeps its
                        ' default value.
                        If loParamSetvar.CSTORAGE_TYPE = "0" Then
                            ' Database storage needs no provider, so loProvider is not assigned on
                            ' this branch.
                            loStorageType = R_EStorageType.Database
                        ElseIf loParamSetvar.CSTORAGE_TYPE = "1" Then
                            ' Cloud storage additionally requires a provider name that is
                            ' recognised below.
                            loStorageType = R_EStorageType.Cloud
                            '***********************************************************************
                            If loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                ' Example: " Azure " becomes "azure" after ToLower and Trim and
                                ' selects AzureDrive. If the provider column is Nothing, ToLower
                                ' throws before this comparison, and the outer Catch records that
                                ' instead of the provider message.
                                loProvider = R_EProviderForCloudStorage.AzureDrive
                            ElseIf loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                ' Example: "GOOGLE" also matches, because case is folded before
                                ' the comparison.
                                loProvider = R_EProviderForCloudStorage.GoogleDrive
                            Else
                                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                                    ' Logged here, and the outer Catch logs the thrown exception
                                    ' again when USE_LOG is "1".
                                    Logger.Log.Error("Storage Provider is empty")
                                End If
                                ' Thrown while loConn is closed, and Finally's State check then
                                ' skips Close. A CSTORAGE_TYPE other than "0" or "1" never reaches
                                ' this branch, and the upload goes ahead with loStorageType at its
                                ' default value.
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        ' A fresh parameter object for this one upload. Only the members set below
                        ' are given values here.
                        Dim loStorageParam As R_AddParameter = New R_AddParameter
                        With loStorageParam
                            ' The file is recorded under the same user that is passed as the
                            ' parcel's creator.
                            .UserId = poPar.CCREATE_BY
                            .StorageType = loStorageType
                            ' On the database branch, this passes loProvider's default value.
                            .ProviderCloudStorage = loProvider
                            ' Data type PMT_PACKAGE_IN_DT with the new reference number and
                            ' position name ties the file to the detail row updated below. CKEY03
                            ' to CKEY10 are always sent empty.
                            With .BusinessKeyParameter
                                ' Taken from the field, not from lcCompanyId, although both are
                                ' read from the CCOMPANY_ID key.
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                                ' Nothing when the procedure returned no row, and "" when the
                                ' query threw before assignment.
                                .CKEY01 = lcRefNo
                                ' Comes from poPar, because this procedure's result supplies only
                                ' the reference number.
                                .CKEY02 = poPar.CPOSITION_NAME
                                .CKEY03 = ""
                                .CKEY04 = ""
                                .CKEY05 = ""
                                .CKEY06 = ""
                                .CKEY07 = ""
                                .CKEY08 = ""
                                .CKEY09 = ""
                                .CKEY10 = ""
                            End With
                            ' Inside this branch OPHOTO is never Nothing, so this always yields
                            ' the photo. IIf evaluates both arguments before choosing.
                            .UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' Example: building B1, unit 1203 and reference PKG-0001 give the file
                            ' name B1_1203_PKG-0001 with the fixed extension JPG. A Nothing
                            ' reference is treated as empty in the concatenation and gives
                            ' B1_1203_.
                            .FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + lcRefNo

                            ' Fixed extension, whatever format the uploaded bytes have.
                            .FileExtension = "JPG"
                        End With

                        ' Called while loConn is closed. It receives the connection string name
                        ' R_StorageConnectionString, not loConn.
                        loStorageResult = R_StorageUtility.AddFile(loStorageParam, "R_StorageConnectionString")

                        ' Reopened for the CSTORAGE_ID update that follows on the same connection.
                        loConn.Open()
                    End If
                End If

                ' Reset before the choice below, so no value can carry over from an earlier step.
                lcStorageID = ""
                ' When no file was stored, loStorageResult is still the instance created at the
                ' start of the scope. A null, empty or whitespace StorageId is always turned into
                ' ''.
                If Not String.IsNullOrWhiteSpace(loStorageResult.StorageId) Then
                    ' Example: a returned ID S1 is written to CSTORAGE_ID as 'S1'.
                    lcStorageID = loStorageResult.StorageId
                Else
                    ' Example: an ID of " " from storage is treated as blank and written as ''.
                    lcStorageID = ""
                End If

                'update cstorage id in pmt package in
                R_ExternalException.R_SP_Init_Exception(loConn)
                ' Keyed on reference number plus position name, the same pair used as CKEY01 and
                ' CKEY02 above. Without a photo, this still runs and writes ''.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_IN_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'",
                                        EscapeSql(lcStorageID), EscapeSql(lcRefNo), EscapeSql(poPar.CPOSITION_NAME))
                ' The update text is logged before execution, as the procedure call was.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If
                Try
                    ' The affected-row count is not used, so a WHERE pair that matches no row goes
                    ' unnoticed here.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                        Logger.Log.Error(ex)
                    End If
                    ' Collected, so the Haserror check below stops Complete.
                    loEx.Add(ex)
                End Try

                ' Reached only when no error was collected. Collected errors are thrown only
                ' after the Using and Finally have finished.
                If loEx.Haserror Then Exit Try
                ' Commits the parcel row and its CSTORAGE_ID together when the Using block ends.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Logs exceptions that left the Using, including the provider check and storage
            ' failures.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Added after any errors the inner blocks already collected.
            loEx.Add(ex)
        Finally
            ' The storage steps may already have closed the connection, hence the State check
            ' before Close. Dispose always runs.
            If loConn IsNot Nothing Then
                ' Needed here because the storage path can leave the connection closed.
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                ' The local is cleared once the connection is disposed.
                loConn = Nothing
            End If
        End Try
        ' Thrown last, so the connection is released before the caller sees any error.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Moves an incoming parcel on through RSP_PM_PROCEED_PACKAGE_IN and optionally attaches a
    ''' photo. The reference number and position name returned by the procedure, not those in poPar,
    ''' key the file and the CSTORAGE_ID update.
    ''' </summary>
    Public Sub proceedPackageIn(ByVal poPar As proceedPackageInDTO)

        ' Errors from the procedure call, the update and the outer block all gather here.
        Dim loEx As New R_Exception
        Dim loResult As List(Of proceedPackageInResultDTO)
        ' An empty instance that the procedure result replaces. The comment at the query explains
        ' when it keeps this value.
        Dim loRtn As New RefNoandPosNameDTO
        Dim loRes As List(Of proceedPackageInResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained before the Try and the scope. A failure here reaches the caller directly.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_PROCEED_PACKAGE_INResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean
        Dim lcStorageID As String = ""

        Try
            ' With Required, the scope joins an ambient transaction when one exists and otherwise
            ' starts its own.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Paired with the R_SP_Get_Exception call after the procedure.
                R_ExternalException.R_SP_Init_Exception(loConn)
                Dim loParamSetvar = New StorageSetupDTO
                ' Keeps an empty StorageId unless AddFile replaces it, which decides the value
                ' written to CSTORAGE_ID.
                Dim loStorageResult As R_SaveResult = New R_SaveResult()

                Dim lcRefNo As String
                ' Example: company C1, property P1, reference PKG-0001, building B1, unit 1203,
                ' position Lobby, a note and user u1 are sent in that order. The reference here is
                ' the caller's, not the one used later.
                lcQuery = String.Format("EXECUTE RSP_PM_PROCEED_PACKAGE_IN
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'" _
                                        , VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CREFERENCE_NO) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CPOSITION_NAME) _
                                        , EscapeSql(poPar.CNOTE) _
                                        , EscapeSql(poPar.CUPDATE_BY))

                Dim lcResult As String = ""
                Try
                    ' If the procedure returns no row, loRtn becomes Nothing, and the first later
                    ' read of loRtn.CREFERENCE_NO throws. The outer Catch records it and the scope
                    ' rolls back. If the query itself throws, loRtn keeps the empty instance from
                    ' its declaration, and the update below then matches on ''.
                    loRtn = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault
                Catch ex As Exception
                    ' Unlike insertPackageIn, no Exit Try follows, so the photo and update steps
                    ' still run after a failed procedure call.
                    loEx.Add(ex)
                End Try

                ' The procedure call is logged after it ran.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' This result is only collected. Nothing here stops the later steps when it
                ' reports an error.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


                ' Without a photo, the update below still runs and writes '' as CSTORAGE_ID on the
                ' returned row.
                If poPar.OPHOTO IsNot Nothing Then


                    Dim lcCompanyId As String = ""
                    ' Read from the same key that initialised VAR_CCOMPANY_ID.
                    lcCompanyId = ConfigurationManager.AppSettings("CCOMPANY_ID").ToString

                    '****************************Add Parameter******************************
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = " & "'" & lcCompanyId & "' ")


                    ' This lookup runs outside an inner Try. A failure goes straight to the outer
                    ' Catch and the whole scope rolls back.
                    loParamSetvar = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault

                    'storage
                    If loParamSetvar IsNot Nothing Then
                        ' Closed for the upload and reopened after it, because the update below
                        ' uses it.
                        loConn.Close()

                        '***********************************************************************
                        Dim loStorageType As R_EStorageType
                        Dim loProvider As R_EProviderForCloudStorage
                        If loParamSetvar.CSTORAGE_TYPE = "0" Then
                            ' Database storage, so the provider is left at its default.
                            loStorageType = R_EStorageType.Database
                        ElseIf loParamSetvar.CSTORAGE_TYPE = "1" Then
                            ' Cloud storage requires the provider check below.
                            loStorageType = R_EStorageType.Cloud
                            '***********************************************************************
                            If loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                ' A value of " azure " or "AZURE" selects AzureDrive after
                                ' trimming and lower-casing.
                                loProvider = R_EProviderForCloudStorage.AzureDrive
                            ElseIf loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                ' Any casing of "google" selects GoogleDrive.
                                loProvider = R_EProviderForCloudStorage.GoogleDrive
                            Else
                                ' Any provider other than azure or google, after trimming and
                                ' lower-casing, ends the scope here without Complete, so the
                                ' procedure's changes are rolled back.
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        Dim loStorageParam As R_AddParameter = New R_AddParameter
                        With loStorageParam
                            ' The update user, not a creator, is recorded on the new file.
                            .UserId = poPar.CUPDATE_BY
                            .StorageType = loStorageType
                            .ProviderCloudStorage = loProvider
                            With .BusinessKeyParameter
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                ' The same data type as the incoming insert, so the file belongs
                                ' to the incoming detail table.
                                .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                                ' From the procedure result, so it matches the WHERE pair of the
                                ' update below.
                                .CKEY01 = loRtn.CREFERENCE_NO
                                .CKEY02 = loRtn.CPOSITION_NAME
                                .CKEY03 = ""
                                .CKEY04 = ""
                                .CKEY05 = ""
                                .CKEY06 = ""
                                .CKEY07 = ""
                                .CKEY08 = ""
                                .CKEY09 = ""
                                .CKEY10 = ""
                            End With
                            ' OPHOTO is always the one chosen inside this branch. IIf returns
                            ' Object, which is assigned to UploadData.
                            .UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' Example: building B1, unit 1203 and returned reference PKG-0001 give
                            ' B1_1203_PKG-0001.
                            .FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + loRtn.CREFERENCE_NO
                            ' Fixed extension for every upload in this class.
                            .FileExtension = "JPG"
                        End With

                        ' Receives the connection string name rather than loConn, and runs while
                        ' loConn is closed.
                        loStorageResult = R_StorageUtility.AddFile(loStorageParam, "R_StorageConnectionString")

                        ' Reopened so that the update after the storage step can run on it.
                        loConn.Open()
                    End If
                End If

                lcStorageID = ""
                ' Example: if AddFile returns ID S1, S1 is written. With no photo, the initial
                ' result has no ID and '' is written.
                If Not String.IsNullOrWhiteSpace(loStorageResult.StorageId) Then
                    lcStorageID = loStorageResult.StorageId
                Else
                    lcStorageID = ""
                End If

                'update cstorage id in pmt package in
                R_ExternalException.R_SP_Init_Exception(loConn)
                ' Keyed on the returned pair, matching CKEY01 and CKEY02 of the stored file.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_IN_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'",
                                        EscapeSql(lcStorageID), EscapeSql(loRtn.CREFERENCE_NO), EscapeSql(loRtn.CPOSITION_NAME))

                Try
                    ' Runs on the reopened connection inside the same scope as the procedure call.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Only recorded. Complete below still runs.
                    loEx.Add(ex)
                End Try

                ' Logged after execution here, so a failed update still has its text in the log.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If


                ' Called even when loEx holds errors from the inner blocks. The changes are then
                ' kept and the caller still receives those errors afterwards.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Reached when something inside the Using threw, so Complete was skipped.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the errors already collected.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Skipped when the storage path left the connection closed.
                    loConn.Close()
                End If
                loConn.Dispose()
                ' The local is cleared after Dispose.
                loConn = Nothing
            End If
        End Try
        ' Throws after the connection is released, even when the scope committed.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Cancels an incoming parcel with one procedure call and no photo handling. The
    ''' TransactionScope wraps only that call.
    ''' </summary>
    Public Sub cancelPackageIn(ByVal poPar As cancelPackageInDTO)

        ' Collects the procedure's failure and its reported error state.
        Dim loEx As New R_Exception
        Dim loResult As List(Of cancelPackageInResultDTO)
        Dim loRtn As cancelPackageInResultDTO
        Dim loRes As List(Of cancelPackageInResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained before the Try. A failure here bypasses loEx.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_CANCEL_PACKAGE_INResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean

        Try
            ' Wraps a single call, so the scope decides only whether that procedure's changes are
            ' kept.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Starts error tracking for the cancel procedure.
                R_ExternalException.R_SP_Init_Exception(loConn)

                ' Example: company C1, property P1, reference PKG-0001, building B1, unit 1203,
                ' position Lobby and user u1, in that order. No cancel note is sent, unlike
                ' cancelPackageOut.
                lcQuery = String.Format("EXECUTE RSP_PM_CANCEL_PACKAGE_IN
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CREFERENCE_NO) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CPOSITION_NAME) _
                                        , EscapeSql(poPar.CUPDATE_BY))


                Try
                    ' Executed as a non-query, so any rows the procedure returns are ignored.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Recorded only, so Complete below is still reached.
                    loEx.Add(ex)
                End Try

                ' The cancel call is logged after it ran.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Its result goes into loEx but does not prevent the Complete call below.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Called even when loEx already holds errors. The scope then commits, and the
                ' caller still gets the exception afterwards.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Reached when something inside the scope threw, so the cancel was not committed.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Added to the errors collected inside the scope.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if still open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Thrown last, after the connection is released.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Filters incoming parcels by building, position, category and a date range. The dates are
    ''' passed as the strings given, quoted like every other argument.
    ''' </summary>
    Public Function getPriorityPackageInList(ByVal poPar As getPriorityPackageInListDTO) As List(Of getPriorityPackageInListResultDTO)

        ' Error collector for this list call.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getPriorityPackageInListResultDTO)
        Dim loRtn As getPriorityPackageInListResultDTO
        Dim loRes As List(Of getPriorityPackageInListResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try, so its failures are not collected in loEx.
        loConn = loDb.GetConnection(lcCon)
        Dim loResultEx As New RSP_PM_GET_PRRTY_PKG_IN_LISTResources.Resources_Dummy_Class()

        Try

            ' Begins the tracking that is read after the query.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Seven positional arguments, ending with the date-from and date-to values.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_IN_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID), EscapeSql(poPar.CPOSITION_NAME), EscapeSql(poPar.CPACKAGE_CATEGORY), EscapeSql(poPar.CPACKAGE_DATE_FROM), EscapeSql(poPar.CPACKAGE_DATE_TO))

            Try
                ' Example: position Lobby and category Box are sent third and fourth after
                ' property and building. The two date strings follow as given, with any quote
                ' doubled by EscapeSql.
                loResult = loDb.SqlExecObjectQuery(Of getPriorityPackageInListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded. The state check still runs below.
                loEx.Add(ex)
            End Try

            ' Collected before the query is logged in this method.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            ' The query is logged after the state was collected.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            ' Logs failures outside the inner Try.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the errors already in loEx.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only an open connection.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Raises all collected errors after cleanup.
        loEx.ThrowExceptionIfErrors()

        ' The incoming parcels that match the filters.
        Return loResult
    End Function
    ''' <summary>
    ''' Reads four result sets in one call and maps the first row of each. In order: table1 is the
    ''' header, table2 central, table3 tower and table4 tenant. The names are assigned by position,
    ''' so the procedure's result-set order must match this list.
    ''' </summary>
    Public Function getPackageInDetail(ByVal poPar As getPackageInDetailDTO) As getPackageInDetailResultDTO_V2

        ' Collects failures from connection, query, mapping and procedure state.
        Dim loEx As New R_Exception
        ' The returned object. Its four parts are filled below, and on success each is never
        ' Nothing.
        Dim loResult As New getPackageInDetailResultDTO_V2
        Dim lcQuery As String = ""
        ' Declared without New, so it stays Nothing when SqlExecMultiResult throws.
        Dim loData As DataSet
        Dim loDb As New R_Db()
        ' Stays Nothing if GetConnection throws, which the Finally test allows for.
        Dim loConn As DbConnection
        ' The New value matters only when loData is Nothing. Otherwise FirstOrDefault replaces it.
        Dim loResultHead As New getPackageInHeaderDetailData_V2
        Dim loResultCentral As New getPackageInCentralDetailData_V2
        Dim loResultTower As New getPackageInTowerDetailData_V2
        Dim loResultTenant As New getPackageInTenantDetailData_V2
        Dim loResultEx As New RSP_PM_GET_PACKAGE_IN_DETAILResources.Resources_Dummy_Class()

        Try
            ' Inside the Try here, so a connection failure is collected in loEx.
            loConn = loDb.GetConnection("")
            R_ExternalException.R_SP_Init_Exception(loConn)

            ' Example: company C1, property P1 and reference PKG-0001 give 'C1','P1','PKG-0001'.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PACKAGE_IN_DETAIL_V2 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CREFERENCE_NO))

            Try
                ' The four names are assigned to the returned result sets in order, and 600 is
                ' passed as the numeric argument of SqlExecMultiResult.
                loData = loDb.SqlExecMultiResult(lcQuery, loConn, False, 600, "table1", "table2", "table3", "table4")
            Catch ex As Exception
                ' Recorded, so mapping is skipped and the state check still runs.
                loEx.Add(ex)
            End Try

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

            ' If the call failed, loData is Nothing and the four parts stay as the empty instances
            ' declared above. The collected error is thrown before the Return anyway.
            If loData IsNot Nothing Then
                ' FirstOrDefault keeps only the first row of each set. Further rows are dropped.
                loResultHead = R_Utility.R_ConvertTo(Of getPackageInHeaderDetailData_V2)(loData.Tables("table1")).FirstOrDefault
                ' The second result set is taken as the central part.
                loResultCentral = R_Utility.R_ConvertTo(Of getPackageInCentralDetailData_V2)(loData.Tables("table2")).FirstOrDefault
                ' The third result set is taken as the tower part.
                loResultTower = R_Utility.R_ConvertTo(Of getPackageInTowerDetailData_V2)(loData.Tables("table3")).FirstOrDefault
                ' The fourth result set is taken as the tenant part.
                loResultTenant = R_Utility.R_ConvertTo(Of getPackageInTenantDetailData_V2)(loData.Tables("table4")).FirstOrDefault
            End If

            ' A part with no row becomes an empty object, so the result always carries four parts
            ' that are not Nothing. IIf builds the New object even when it is not used.
            loResult.getPackageHeaderDetail = IIf(loResultHead Is Nothing, New getPackageInHeaderDetailData_V2, loResultHead)
            ' IIf returns Object, which is converted to the property's type on assignment.
            loResult.getPackageCentralDetail = IIf(loResultCentral Is Nothing, New getPackageInCentralDetailData_V2, loResultCentral)
            ' Example: if the tower set has no rows, an empty tower object is stored.
            loResult.getPackageTowerDetail = IIf(loResultTower Is Nothing, New getPackageInTowerDetailData_V2, loResultTower)
            ' The tenant part follows the same rule.
            loResult.getPackageTenantDetail = IIf(loResultTenant Is Nothing, New getPackageInTenantDetailData_V2, loResultTenant)

            ' Skipped when mapping above threw, because control then goes to the outer Catch.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Logs failures from connection, mapping or state reading.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Combined with an earlier query error, if there was one.
            loEx.Add(ex)
        Finally
            ' Needed because loConn is Nothing when GetConnection failed.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Throws before the Return whenever anything failed.
        loEx.ThrowExceptionIfErrors()

        ' The assembled detail, with four non-Nothing parts.
        Return loResult

    End Function
    ''' <summary>
    ''' Updates an incoming parcel and handles three photo cases. If the row already has a storage
    ''' ID and a photo is sent, that file is replaced under the same ID. If the row has no storage
    ''' ID and a photo is sent, a new file is added. If no photo is sent, the existing storage ID is
    ''' passed back to the procedure unchanged, so the link survives the update.
    ''' </summary>
    Public Sub modifyPackageIn(ByVal poPar As modifyPackageInDTO)

        ' Collects errors from the procedure call and its state. Failures before that reach the
        ' outer Catch.
        Dim loEx As New R_Exception
        Dim loResult As List(Of modifyPackageInResultDTO)
        Dim loRtn As modifyPackageInResultDTO
        Dim loRes As List(Of modifyPackageInResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained before the Try and the scope, so its failure bypasses loEx.
        loConn = loDb.GetConnection(lcCon)
        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_MODIFY_PACKAGE_INResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean
        Dim lcStorageID As String = ""

        Try
            ' Required scope. The lookup, any storage step and the procedure all run inside it.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)


                ' Reassigned only on the add-file path.
                Dim loParamSetvar = New StorageSetupDTO
                ' Left with an empty StorageId on the no-photo path, which makes lcResult1 fall
                ' back to the existing ID.
                Dim loStorageResult As R_SaveResult = New R_SaveResult()

                'cari storageid
                lcQuery = String.Format("Select CSTORAGE_ID from PMT_PACKAGE_IN_DT " &
                                        " where CREFERENCE_NO = " & "'" & EscapeSql(poPar.CREFERENCE_NO) & "' " &
                                        " AND CPOSITION_NAME = " & "'" & EscapeSql(poPar.CPOSITION_NAME) & "' ")
                ' Holds the row's existing storage ID, or Nothing when there is none.
                Dim lcResult As String = ""
                ' This lookup runs before R_SP_Init_Exception and outside any inner Try. A failure
                ' here goes straight to the outer Catch, Complete is never reached, and nothing in
                ' the scope is kept. No row, or a NULL column, gives Nothing, which is treated as
                ' no existing file.
                lcResult = loDb.SqlExecObjectQuery(Of String)(lcQuery, loConn, False).FirstOrDefault

                ' The lookup text is logged after the lookup ran.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                'update file storage
                If Not String.IsNullOrWhiteSpace(lcResult) Then
                    ' Reached only when the row already has a storage ID. UpdateFile keeps that ID
                    ' and replaces the content and user. If it returns no ID, lcResult1 below
                    ' falls back to the one just read.
                    If poPar.OPHOTO IsNot Nothing Then
                        ' The connection is closed for the storage call and reopened straight
                        ' after it, because the procedure call below needs it open. If UpdateFile
                        ' throws, the connection stays closed. Finally then skips Close and only
                        ' disposes it.
                        loConn.Close()
                        ''berarti update file
                        Dim loUpdateParam As R_UpdateParameter = New R_UpdateParameter

                        ' Example: an existing ID S1 is reused, and the new photo replaces the
                        ' content stored under S1.
                        loUpdateParam.StorageId = lcResult
                        ' Sent as given, without the IIf wrapping used on the add paths.
                        loUpdateParam.UploadData = poPar.OPHOTO
                        ' The update user is recorded as the one who replaced the file.
                        loUpdateParam.UserId = poPar.CUPDATE_BY


                        ' No STORAGE_DATA_SETUP lookup happens on this path. The parameter carries
                        ' only ID, data and user.
                        loStorageResult = R_StorageUtility.UpdateFile(loUpdateParam, "R_StorageConnectionString")
                        ' Reopened for the procedure call that follows.
                        loConn.Open()
                    End If
                Else
                    ' With no existing file, the keys come from poPar, because this method has no
                    ' procedure result yet. The new file is keyed by the reference number and
                    ' position name the caller sent.
                    If poPar.OPHOTO IsNot Nothing Then

                        '****************************Add Parameter******************************
                        lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = " & "'" & VAR_CCOMPANY_ID & "' ")


                        ' Filtered on VAR_CCOMPANY_ID rather than a fresh configuration read. With
                        ' no setup row, no file is added and lcResult1 falls back to lcResult.
                        loParamSetvar = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault

                        'storage
                        If loParamSetvar IsNot Nothing Then
                            ' Closed for the upload and reopened after AddFile for the procedure
                            ' call.
                            loConn.Close()

                            '***********************************************************************
                            Dim loStorageType As R_EStorageType
                            Dim loProvider As R_EProviderForCloudStorage
                            If loParamSetvar.CSTORAGE_TYPE = "0" Then
                                ' Database storage, so the provider keeps its default.
                                loStorageType = R_EStorageType.Database
                            ElseIf loParamSetvar.CSTORAGE_TYPE = "1" Then
                                ' Cloud storage needs a recognised provider below.
                                loStorageType = R_EStorageType.Cloud
                                '***********************************************************************
                                If loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                    ' Matched after ToLower and Trim, so " Azure " also selects
                                    ' AzureDrive.
                                    loProvider = R_EProviderForCloudStorage.AzureDrive
                                ElseIf loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                    ' Any casing of "google" selects GoogleDrive.
                                    loProvider = R_EProviderForCloudStorage.GoogleDrive
                                Else
                                    ' Thrown while the connection is closed. The scope ends
                                    ' without Complete, and nothing in it is kept.
                                    Throw New Exception("Storage Provider is empty")
                                End If
                            End If

                            Dim loStorageParam As R_AddParameter = New R_AddParameter
                            With loStorageParam
                                ' The update user is recorded on the new file.
                                .UserId = poPar.CUPDATE_BY
                                .StorageType = loStorageType
                                .ProviderCloudStorage = loProvider
                                With .BusinessKeyParameter
                                    .CCOMPANY_ID = VAR_CCOMPANY_ID
                                    .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                                    ' From poPar, the same pair the lookup above used. After the
                                    ' procedure stores the new ID, a later modify finds it through
                                    ' that lookup.
                                    .CKEY01 = poPar.CREFERENCE_NO
                                    ' The caller's position name is the second key.
                                    .CKEY02 = poPar.CPOSITION_NAME
                                    .CKEY03 = ""
                                    .CKEY04 = ""
                                    .CKEY05 = ""
                                    .CKEY06 = ""
                                    .CKEY07 = ""
                                    .CKEY08 = ""
                                    .CKEY09 = ""
                                    .CKEY10 = ""
                                End With
                                .UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                                ' Example: building B1, unit 1203 and the caller's reference
                                ' PKG-0001 give B1_1203_PKG-0001.
                                .FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + poPar.CREFERENCE_NO
                                .FileExtension = "JPG"
                            End With

                            ' Runs with loConn closed and receives only the connection string
                            ' name.
                            loStorageResult = R_StorageUtility.AddFile(loStorageParam, "R_StorageConnectionString")

                            ' Reopened so the procedure call can use it.
                            loConn.Open()
                        End If
                    End If
                End If

                ' Becomes argument {10} of the procedure call below.
                Dim lcResult1 As String = ""
                ' Prefers the ID the storage call just returned and otherwise keeps the one read
                ' from the row. Example: if a photo is added to a row that had none, the new ID is
                ' used. If no photo is sent to a row holding ID X, X is sent back. If neither
                ' exists, '' is sent.
                If Not String.IsNullOrWhiteSpace(loStorageResult.StorageId) Then
                    ' Example: a new photo on a row without an ID, or a replaced file, gives the
                    ' ID that storage returned.
                    lcResult1 = loStorageResult.StorageId
                Else
                    ' This may be Nothing, "" or whitespace. EscapeSql sends Nothing as '' and
                    ' keeps a whitespace value such as " " as ' '.
                    lcResult1 = lcResult
                End If

                ' Initialised only here, after the lookup and any storage call, just before the
                ' one procedure call it is paired with.
                R_ExternalException.R_SP_Init_Exception(loConn)

                ' Twelve positional arguments. {10} is the storage ID chosen above, and the
                ' procedure writes it, not a separate UPDATE as in the other write methods.
                ' Argument order must follow the procedure's parameter order.
                lcQuery = String.Format("EXECUTE RSP_PM_MODIFY_PACKAGE_IN 
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'
                        ,'{8}'
                        ,'{9}'
                        ,'{10}'
                        ,'{11}'", VAR_CCOMPANY_ID _
                                       , EscapeSql(poPar.CPROPERTY_ID) _
                                       , EscapeSql(poPar.CREFERENCE_NO) _
                                       , EscapeSql(poPar.CBUILDING_ID) _
                                       , EscapeSql(poPar.CUNIT_ID) _
                                       , EscapeSql(poPar.CPOSITION_NAME) _
                                       , EscapeSql(poPar.CBUILDING_NAME) _
                                       , EscapeSql(poPar.CPACKAGE_CATEGORY) _
                                       , EscapeSql(poPar.CRECEIVER_NAME) _
                                       , EscapeSql(poPar.CNOTE) _
                                       , EscapeSql(lcResult1) _
                                       , EscapeSql(poPar.CUPDATE_BY))

                Try
                    ' The procedure's result rows are not read.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Recorded only. Complete below still runs.
                    loEx.Add(ex)
                End Try
                ' Logged after execution, whatever the outcome.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Collected, but it does not prevent Complete.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Reached whenever nothing was thrown, even if loEx holds errors. Those errors are
                ' then raised after a committed scope.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Reached when the lookup, the provider check or a storage call threw. In that case
            ' the scope did not commit.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins any earlier collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Skipped when a storage call left the connection closed.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' All errors are raised after the connection is released.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Runs RSP_PM_CMPLT_FROM_CTR_PKG_IN, then repeats the photo and CSTORAGE_ID steps of
    ''' proceedPackageIn using the reference number and position name the procedure returns.
    ''' </summary>
    Public Sub completeFromCentralPackageIn(ByVal poPar As completeFromCentralPackageInDTO)

        ' Error collector shared by the procedure call, the update and the outer Catch.
        Dim loEx As New R_Exception
        Dim loResult As List(Of completeFromCentralPackageInResultDTO)
        ' Starts empty. It keeps this value only when the procedure call throws.
        Dim loRtn As New RefNoandPosNameDTO
        Dim loRes As List(Of completeFromCentralPackageInResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained before the Try, so a failure here reaches the caller directly.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_CMPLT_FROM_CTR_PKG_INResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean
        Dim lcStorageID As String = ""

        Try
            ' Required scope around the procedure, the optional upload and the update.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Paired with the R_SP_Get_Exception call after the procedure.
                R_ExternalException.R_SP_Init_Exception(loConn)
                Dim loParamSetvar = New StorageSetupDTO
                ' AddFile replaces it only when a file is actually stored.
                Dim loStorageResult As R_SaveResult = New R_SaveResult()
                ' Example: company C1, property P1, reference PKG-0001, building B1, unit 1203,
                ' position Lobby, a note and user u1, in that order.
                lcQuery = String.Format("EXECUTE RSP_PM_CMPLT_FROM_CTR_PKG_IN
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'" _
                                        , VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CREFERENCE_NO) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CPOSITION_NAME) _
                                        , EscapeSql(poPar.CNOTE) _
                                        , EscapeSql(poPar.CUPDATE_BY))


                Dim lcResult As String = ""
                Try
                    ' No row makes loRtn Nothing, and the first later read of it throws. The outer
                    ' Catch then records the error and the scope rolls back.
                    loRtn = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault
                Catch ex As Exception
                    ' Recorded only. The photo and update steps still run.
                    loEx.Add(ex)
                End Try
                ' Logged after execution.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Collected without stopping the steps that follow.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


                ' Without a photo, the storage setup lookup is skipped entirely.
                If poPar.OPHOTO IsNot Nothing Then


                    Dim lcCompanyId As String = ""
                    ' The same configuration key as VAR_CCOMPANY_ID.
                    lcCompanyId = ConfigurationManager.AppSettings("CCOMPANY_ID").ToString

                    '****************************Add Parameter******************************
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = " & "'" & lcCompanyId & "' ")
                    ' Runs outside an inner Try. A failure goes to the outer Catch, and the scope
                    ' rolls back.
                    loParamSetvar = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault

                    'storage
                    If loParamSetvar IsNot Nothing Then
                        ' Closed for the storage call and reopened after it for the update.
                        loConn.Close()

                        '***********************************************************************
                        Dim loStorageType As R_EStorageType
                        Dim loProvider As R_EProviderForCloudStorage
                        If loParamSetvar.CSTORAGE_TYPE = "0" Then
                            ' Database storage, so the provider is not assigned.
                            loStorageType = R_EStorageType.Database
                        ElseIf loParamSetvar.CSTORAGE_TYPE = "1" Then
                            ' Cloud storage requires the provider check below.
                            loStorageType = R_EStorageType.Cloud
                            '***********************************************************************
                            If loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                ' Matched after folding case and trimming spaces.
                                loProvider = R_EProviderForCloudStorage.AzureDrive
                            ElseIf loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                ' Any casing of "google" selects GoogleDrive.
                                loProvider = R_EProviderForCloudStorage.GoogleDrive
                            Else
                                ' Ending here skips Complete, so the completion recorded by the
                                ' procedure is rolled back.
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        Dim loStorageParam As R_AddParameter = New R_AddParameter
                        With loStorageParam
                            ' The update user is recorded on the stored file.
                            .UserId = poPar.CUPDATE_BY
                            .StorageType = loStorageType
                            .ProviderCloudStorage = loProvider
                            With .BusinessKeyParameter
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                ' Ties the file to the incoming detail table that the update below
                                ' writes.
                                .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                                ' From the procedure result, matching the update's WHERE pair.
                                .CKEY01 = loRtn.CREFERENCE_NO
                                .CKEY02 = loRtn.CPOSITION_NAME
                                .CKEY03 = ""
                                .CKEY04 = ""
                                .CKEY05 = ""
                                .CKEY06 = ""
                                .CKEY07 = ""
                                .CKEY08 = ""
                                .CKEY09 = ""
                                .CKEY10 = ""
                            End With
                            ' Always OPHOTO inside this branch, passed as Object from IIf.
                            .UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' Example: B1, 1203 and the returned reference PKG-0001 give
                            ' B1_1203_PKG-0001.
                            .FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + loRtn.CREFERENCE_NO
                            .FileExtension = "JPG"
                        End With

                        ' Runs while loConn is closed and uses the named connection string.
                        loStorageResult = R_StorageUtility.AddFile(loStorageParam, "R_StorageConnectionString")

                        ' Reopened for the update.
                        loConn.Open()
                    End If
                End If

                lcStorageID = ""
                If Not String.IsNullOrWhiteSpace(loStorageResult.StorageId) Then
                    ' Example: a returned ID S7 is written as 'S7'.
                    lcStorageID = loStorageResult.StorageId
                Else
                    ' A blank or missing ID is written as ''.
                    lcStorageID = ""
                End If

                'update cstorage id in pmt package in
                R_ExternalException.R_SP_Init_Exception(loConn)
                ' Without a photo, CSTORAGE_ID is written as ''.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_IN_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'",
                                        EscapeSql(lcStorageID), EscapeSql(loRtn.CREFERENCE_NO), EscapeSql(loRtn.CPOSITION_NAME))
                Try
                    ' The affected-row count is not used.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Recorded. Complete still runs below.
                    loEx.Add(ex)
                End Try

                ' Logged after execution.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If


                ' Called even when loEx holds errors, so the changes are kept and those errors are
                ' raised afterwards.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Logs failures that ended the scope without Complete.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the errors already collected.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if the storage path left it open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Thrown after cleanup.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Takes completeFromCentralPackageInDTO, the same input type as the central variant. Only the
    ''' procedure differs: RSP_PM_CMPLT_FROM_TWR_PKG_IN.
    ''' </summary>
    Public Sub completeFromTowerPackageIn(ByVal poPar As completeFromCentralPackageInDTO)

        ' Error collector for the tower completion.
        Dim loEx As New R_Exception
        Dim loResult As List(Of completeFromTowerPackageInResultDTO)
        ' Empty until the procedure result replaces it.
        Dim loRtn As New RefNoandPosNameDTO
        Dim loRes As List(Of completeFromTowerPackageInResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained outside the Try, so its failure is not collected.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_CMPLT_FROM_CTR_PKG_INResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean
        Dim lcStorageID As String = ""

        Try
            ' Required scope around all the steps of this completion.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Starts the error tracking read after the procedure.
                R_ExternalException.R_SP_Init_Exception(loConn)
                Dim loParamSetvar = New StorageSetupDTO
                ' Keeps an empty StorageId when no file is stored.
                Dim loStorageResult As R_SaveResult = New R_SaveResult()
                ' Example: company C1, property P1, reference PKG-0001, building B1, unit 1203,
                ' position Lobby, a note and user u1. The layout is identical to the central call.
                lcQuery = String.Format("EXECUTE RSP_PM_CMPLT_FROM_TWR_PKG_IN
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'" _
                                        , VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CREFERENCE_NO) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CPOSITION_NAME) _
                                        , EscapeSql(poPar.CNOTE) _
                                        , EscapeSql(poPar.CUPDATE_BY))


                Dim lcResult As String = ""
                Try
                    ' No row makes loRtn Nothing, and the scope rolls back at the first read of
                    ' it.
                    loRtn = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault
                Catch ex As Exception
                    ' Recorded. The later steps still run.
                    loEx.Add(ex)
                End Try
                ' Logged after the call.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Collected without stopping the later steps.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


                ' Without a photo, only the update with '' runs.
                If poPar.OPHOTO IsNot Nothing Then


                    Dim lcCompanyId As String = ""
                    ' Read from the same key as VAR_CCOMPANY_ID.
                    lcCompanyId = ConfigurationManager.AppSettings("CCOMPANY_ID").ToString

                    '****************************Add Parameter******************************
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = " & "'" & lcCompanyId & "' ")
                    ' Not wrapped in an inner Try. A failure rolls back the scope through the
                    ' outer Catch.
                    loParamSetvar = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault

                    'storage
                    If loParamSetvar IsNot Nothing Then
                        ' Closed for the storage call and reopened after it.
                        loConn.Close()

                        '***********************************************************************
                        Dim loStorageType As R_EStorageType
                        Dim loProvider As R_EProviderForCloudStorage
                        If loParamSetvar.CSTORAGE_TYPE = "0" Then
                            ' Database storage, with the provider left at its default.
                            loStorageType = R_EStorageType.Database
                        ElseIf loParamSetvar.CSTORAGE_TYPE = "1" Then
                            ' Cloud storage, so the provider is checked below.
                            loStorageType = R_EStorageType.Cloud
                            '***********************************************************************
                            If loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                ' Case and surrounding spaces are ignored in the comparison.
                                loProvider = R_EProviderForCloudStorage.AzureDrive
                            ElseIf loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                ' Any casing of "google" selects GoogleDrive.
                                loProvider = R_EProviderForCloudStorage.GoogleDrive
                            Else
                                ' Ends the scope without Complete, so the procedure's changes are
                                ' rolled back.
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        Dim loStorageParam As R_AddParameter = New R_AddParameter
                        With loStorageParam
                            ' The update user is recorded on the file.
                            .UserId = poPar.CUPDATE_BY
                            .StorageType = loStorageType
                            .ProviderCloudStorage = loProvider
                            With .BusinessKeyParameter
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                ' Same incoming detail data type as the other incoming write
                                ' methods.
                                .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                                ' The returned reference number, shared with the update's WHERE
                                ' clause.
                                .CKEY01 = loRtn.CREFERENCE_NO
                                .CKEY02 = loRtn.CPOSITION_NAME
                                .CKEY03 = ""
                                .CKEY04 = ""
                                .CKEY05 = ""
                                .CKEY06 = ""
                                .CKEY07 = ""
                                .CKEY08 = ""
                                .CKEY09 = ""
                                .CKEY10 = ""
                            End With
                            ' OPHOTO is the value chosen here.
                            .UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' Example: B1, 1203 and reference PKG-0001 give B1_1203_PKG-0001.
                            .FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + loRtn.CREFERENCE_NO
                            .FileExtension = "JPG"
                        End With

                        ' Uses the named connection string while loConn is closed.
                        loStorageResult = R_StorageUtility.AddFile(loStorageParam, "R_StorageConnectionString")

                        ' Reopened for the update that follows.
                        loConn.Open()
                    End If
                End If

                lcStorageID = ""
                If Not String.IsNullOrWhiteSpace(loStorageResult.StorageId) Then
                    ' A non-blank ID from storage is written unchanged.
                    lcStorageID = loStorageResult.StorageId
                Else
                    ' A blank ID is written as ''.
                    lcStorageID = ""
                End If

                'update cstorage id in pmt package in
                R_ExternalException.R_SP_Init_Exception(loConn)
                ' Keyed on the returned pair. Without a photo, CSTORAGE_ID becomes ''.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_IN_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'",
                                        EscapeSql(lcStorageID), EscapeSql(loRtn.CREFERENCE_NO), EscapeSql(loRtn.CPOSITION_NAME))
                Try
                    ' The affected-row count is not checked.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Recorded only.
                    loEx.Add(ex)
                End Try

                ' Logged after execution.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If


                ' Reached even when loEx holds errors, which are then thrown after the commit.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Logs failures that skipped Complete.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Added to the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only an open connection.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' All errors are raised after cleanup.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Checks a pickup code for a position. Returns the first matching row, or Nothing when there
    ''' is none. Finding no row is not an error here.
    ''' </summary>
    Public Function getValidatePackageIn(ByVal poPar As getValidatePackageInDTO) As getValidatePackageInResultDTO
        ' Collects errors for this validation call.
        Dim loEx As New R_Exception
        ' Overwritten after the error check, so this New instance is never returned.
        Dim loResult As New getValidatePackageInResultDTO
        Dim loRtn As getValidatePackageInResultDTO
        ' Starts as an empty list, so FirstOrDefault below has a list to work on.
        Dim loRes As New List(Of getValidatePackageInResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        ' Created inside the Try, so a constructor failure is collected.
        Dim loDb As R_Db
        ' Nothing when GetConnection fails, which the Finally test allows for.
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        Dim loResultEx As New RSP_PM_VALIDATE_PACKAGE_INResources.Resources_Dummy_Class()


        Try
            loDb = New R_Db()
            ' Inside the Try here, unlike in the list methods.
            loConn = loDb.GetConnection(lcCon)
            R_ExternalException.R_SP_Init_Exception(loConn)
            ' Example: company C1, property P1, code AB12 and position Lobby give
            ' 'C1','P1','AB12','Lobby'.
            lcQuery = String.Format("EXECUTE RSP_PM_VALIDATE_PACKAGE_IN 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CUNIQUE_CODE), EscapeSql(poPar.CPOSITION_NAME))

            Try
                ' Replaces the empty list from the declaration when the call succeeds.
                loRes = loDb.SqlExecObjectQuery(Of getValidatePackageInResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded. The empty list remains and the error is thrown below.
                loEx.Add(ex)
            End Try

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Collected before the connection is closed.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Logs failures outside the inner Try.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins any query error already collected.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                ' Needed because loConn may be Nothing or already closed.
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Throws before any row is taken, whenever a step failed.
        loEx.ThrowExceptionIfErrors()
        ' Taken after the error check, so a failed call never returns a partial row.
        loResult = loRes.FirstOrDefault
        ' Callers compare this with Nothing to tell a code with no match from a matching one.
        Return loResult
    End Function
    ''' <summary>
    ''' Checks a pickup code against one reference number. Unlike getValidatePackageIn, an empty
    ''' result is an error, so the caller gets either a row or an exception.
    ''' </summary>
    Public Function getValidateDetailPackageIn(ByVal poPar As getValidateDetailPackageInDTO) As getValidateDetailPackageInResultDTO
        ' Collects failures, plus the PS001 error for an empty result.
        Dim loEx As New R_Exception
        ' Set only after the error check, from the first row.
        Dim loResult As getValidateDetailPackageInResultDTO
        Dim loRtn As getValidateDetailPackageInResultDTO
        ' Starts as an empty list, so Count below is defined even when the query threw.
        Dim loRes As New List(Of getValidateDetailPackageInResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Its type is the one used to look up the PS001 message below.
        Dim loResultEx As New RSP_PM_VALIDATE_DETAIL_PACKAGE_INResources.Resources_Dummy_Class()


        Try
            loDb = New R_Db()
            ' Obtained inside the Try, so its failure is collected in loEx.
            loConn = loDb.GetConnection(lcCon)
            R_ExternalException.R_SP_Init_Exception(loConn)
            ' Example: company C1, property P1, code AB12, position Lobby and reference PKG-0001,
            ' in that order. The reference comes last, after the position.
            lcQuery = String.Format("EXECUTE RSP_PM_VALIDATE_DETAIL_PACKAGE_IN 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CUNIQUE_CODE), EscapeSql(poPar.CPOSITION_NAME), EscapeSql(poPar.CREFERENCE_NO))

            Try
                ' Replaces the empty list when the call succeeds.
                loRes = loDb.SqlExecObjectQuery(Of getValidateDetailPackageInResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded, which also makes Haserror true below, so PS001 is not added.
                loEx.Add(ex)
            End Try

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Collected before the empty-result check that depends on it.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
            ' Checked first so that a failed call reports its own error instead of PS001. PS001 is
            ' added only when the call succeeded and returned zero rows.
            If Not loEx.Haserror Then
                ' Example: a successful call returning zero rows adds PS001, and the caller
                ' receives that error.
                If loRes.Count = 0 Then
                    ' The message for PS001 is looked up against the resource class of this
                    ' procedure.
                    loEx.Add(R_Utility.R_GetError(GetType(RSP_PM_VALIDATE_DETAIL_PACKAGE_INResources.Resources_Dummy_Class), "PS001"))
                End If
            End If
        Catch ex As Exception
            ' Logs failures outside the inner Try.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Added with anything already collected.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Raises PS001 or any other collected error here.
        loEx.ThrowExceptionIfErrors()
        ' The first row. Any further rows are ignored.
        loResult = loRes.FirstOrDefault
        ' Read only after ThrowExceptionIfErrors, so zero rows never reach this point. loRes
        ' starts as an empty list, so Count works even when the query threw.
        Return loResult
    End Function
    ''' <summary>
    ''' Same filter set as the TW and TN variants. The seventh argument is CPACKAGE_ORDER_TYPE, and
    ''' no position name is sent.
    ''' </summary>
    Public Function getPriorityPackageInCTList(ByVal poPar As getPriorityPackageInCTListDTO_V2) As List(Of getPriorityPackageInCTListResultDTO_V2)

        ' Collects failures of this list call.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getPriorityPackageInCTListResultDTO_V2)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try. A failure bypasses loEx.
        loConn = loDb.GetConnection(lcCon)

        Try

            ' Starts tracking for the V2 procedure.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Example: company C1, property P1, building B1, category Box, the two date strings
            ' and order type N, in that order. Sending the position name here would shift every
            ' later argument.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_IN_CT_LIST_V2 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID), EscapeSql(poPar.CPACKAGE_CATEGORY), EscapeSql(poPar.CPACKAGE_DATE_FROM), EscapeSql(poPar.CPACKAGE_DATE_TO), EscapeSql(poPar.CPACKAGE_ORDER_TYPE))

            Try
                ' Rows are mapped to getPriorityPackageInCTListResultDTO_V2.
                loResult = loDb.SqlExecObjectQuery(Of getPriorityPackageInCTListResultDTO_V2)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded. The state check still runs.
                loEx.Add(ex)
            End Try

            ' Logged after execution.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Collected before the connection is closed.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Logs failures outside the inner Try.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Combined with any earlier errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Throws after cleanup if anything failed.
        loEx.ThrowExceptionIfErrors()

        ' The matching parcels from the CT procedure.
        Return loResult
    End Function
    ''' <summary>
    ''' Same arguments as getPriorityPackageInCTList. Only the procedure differs.
    ''' </summary>
    Public Function getPriorityPackageInTWList(ByVal poPar As getPriorityPackageInTWListDTO_V2) As List(Of getPriorityPackageInTWListResultDTO_V2)

        ' Error collector for the TW list.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getPriorityPackageInTWListResultDTO_V2)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try, outside loEx.
        loConn = loDb.GetConnection(lcCon)

        Try

            ' Starts the tracking that is read after the query.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Uses the same seven arguments as the CT list, in the same order, ending with the
            ' order type.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_IN_TW_LIST_V2 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID), EscapeSql(poPar.CPACKAGE_CATEGORY), EscapeSql(poPar.CPACKAGE_DATE_FROM), EscapeSql(poPar.CPACKAGE_DATE_TO), EscapeSql(poPar.CPACKAGE_ORDER_TYPE))

            Try
                ' Rows are mapped to the TW result type.
                loResult = loDb.SqlExecObjectQuery(Of getPriorityPackageInTWListResultDTO_V2)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded only.
                loEx.Add(ex)
            End Try

            ' Logged after the call.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Read while the connection is still open.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Outer-catch logging.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only an open connection.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Raises the errors after cleanup.
        loEx.ThrowExceptionIfErrors()

        ' The matching parcels from the TW procedure.
        Return loResult
    End Function
    ''' <summary>
    ''' Same arguments as getPriorityPackageInCTList. Only the procedure differs.
    ''' </summary>
    Public Function getPriorityPackageInTNList(ByVal poPar As getPriorityPackageInTNListDTO_V2) As List(Of getPriorityPackageInTNListResultDTO_V2)

        ' Error collector for the TN list.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getPriorityPackageInTNListResultDTO_V2)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try, so a failure is not collected.
        loConn = loDb.GetConnection(lcCon)

        Try

            ' Starts tracking for this procedure.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Same argument order as the CT and TW lists. Example: the order type is the seventh
            ' argument.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_IN_TN_LIST_V2 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID), EscapeSql(poPar.CPACKAGE_CATEGORY), EscapeSql(poPar.CPACKAGE_DATE_FROM), EscapeSql(poPar.CPACKAGE_DATE_TO), EscapeSql(poPar.CPACKAGE_ORDER_TYPE))

            Try
                ' Rows are mapped to the TN result type.
                loResult = loDb.SqlExecObjectQuery(Of getPriorityPackageInTNListResultDTO_V2)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded only.
                loEx.Add(ex)
            End Try

            ' Logged after the call.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Collected before Finally.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Outer-catch logging.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Added to the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Throws after cleanup if needed.
        loEx.ThrowExceptionIfErrors()

        ' The matching parcels from the TN procedure.
        Return loResult
    End Function
    ''' <summary>
    ''' Records an outgoing parcel. No position name is sent. The procedure returns the reference
    ''' number and position name that key the photo and the CSTORAGE_ID update on
    ''' PMT_PACKAGE_OUT_DT.
    ''' </summary>
    Public Sub insertPackageOut(ByVal poPar As insertPackageOutDTO)

        ' Collects errors from the insert, the update and the outer block.
        Dim loEx As New R_Exception
        Dim loResult As List(Of insertPackageOutResultDTO)
        ' Starts empty. It keeps this value when the insert call throws, and blanks are then sent
        ' as keys.
        Dim loRtn As New RefNoandPosNameDTO
        Dim loRes As List(Of insertPackageOutResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained outside the Try and the scope, so its failure reaches the caller directly.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_INSERT_PACKAGE_OUTResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean
        Dim lcStorageID As String = ""

        Try
            ' Required scope. The insert, the optional upload and the update commit together.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Paired with the R_SP_Get_Exception call right after the insert.
                R_ExternalException.R_SP_Init_Exception(loConn)
                Dim loParamSetvar = New StorageSetupDTO
                ' Keeps an empty StorageId unless a file is stored.
                Dim loStorageResult As R_SaveResult = New R_SaveResult()
                ' Nine arguments, with no position name or reference number sent. CSENDER_NAME
                ' takes the place after the category that CRECEIVER_NAME has in the incoming
                ' insert.
                lcQuery = String.Format("EXECUTE RSP_PM_INSERT_PACKAGE_OUT
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'
                        ,'{8}'" _
                                        , VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CBUILDING_NAME) _
                                        , EscapeSql(poPar.CPACKAGE_CATEGORY) _
                                        , EscapeSql(poPar.CSENDER_NAME) _
                                        , EscapeSql(poPar.CNOTE) _
                                        , EscapeSql(poPar.CCREATE_BY))


                Dim lcResult As String = ""
                Try
                    ' If the procedure returns no row, loRtn becomes Nothing and the
                    ' IsNullOrWhiteSpace checks below throw on loRtn.CREFERENCE_NO. The scope then
                    ' rolls back. If the query throws, loRtn keeps its empty instance and blanks
                    ' are sent.
                    loRtn = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault
                Catch ex As Exception
                    ' Recorded only. No Exit Try follows, unlike insertPackageIn.
                    loEx.Add(ex)
                End Try
                ' Collected before the query is logged in this method.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Logged after execution.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Without a photo, only the update with '' runs.
                If poPar.OPHOTO IsNot Nothing Then
                    Dim lcCompanyId As String = ""
                    ' The same configuration key as VAR_CCOMPANY_ID.
                    lcCompanyId = ConfigurationManager.AppSettings("CCOMPANY_ID").ToString

                    '****************************Add Parameter******************************
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = " & "'" & lcCompanyId & "' ")
                    ' Outside an inner Try. A failure rolls back the whole scope.
                    loParamSetvar = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault

                    'storage
                    If loParamSetvar IsNot Nothing Then
                        ' Closed for the upload and reopened after AddFile for the update.
                        loConn.Close()

                        '***********************************************************************
                        Dim loStorageType As R_EStorageType
                        Dim loProvider As R_EProviderForCloudStorage
                        If loParamSetvar.CSTORAGE_TYPE = "0" Then
                            ' Database storage, so the provider is not assigned.
                            loStorageType = R_EStorageType.Database
                        ElseIf loParamSetvar.CSTORAGE_TYPE = "1" Then
                            ' Cloud storage, checked against known providers below.
                            loStorageType = R_EStorageType.Cloud
                            '***********************************************************************
                            If loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                ' " Azure " or "AZURE" also selects AzureDrive.
                                loProvider = R_EProviderForCloudStorage.AzureDrive
                            ElseIf loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                ' Any casing of "google" selects GoogleDrive.
                                loProvider = R_EProviderForCloudStorage.GoogleDrive
                            Else
                                ' Thrown with the connection closed. The scope ends without
                                ' Complete.
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        ' Data type PMT_PACKAGE_OUT_DT marks this file as belonging to the
                        ' outgoing detail row.
                        Dim loStorageParam As R_AddParameter = New R_AddParameter() With {
                            .UserId = poPar.CCREATE_BY,
                            .StorageType = loStorageType,
                            .ProviderCloudStorage = loProvider
                        }

                        ' Business key set after the initializer, on the same parameter object.
                        With loStorageParam.BusinessKeyParameter
                            .CCOMPANY_ID = VAR_CCOMPANY_ID
                            .CDATA_TYPE = "PMT_PACKAGE_OUT_DT"
                            ' A Nothing or whitespace reference becomes "". IIf returns Object,
                            ' which is converted to String on assignment.
                            .CKEY01 = IIf(Not String.IsNullOrWhiteSpace(loRtn.CREFERENCE_NO), loRtn.CREFERENCE_NO, "")
                            ' Same blank-to-"" rule for the position name. Example: " " becomes
                            ' "".
                            .CKEY02 = IIf(Not String.IsNullOrWhiteSpace(loRtn.CPOSITION_NAME), loRtn.CPOSITION_NAME, "")
                            .CKEY03 = ""
                            .CKEY04 = ""
                            .CKEY05 = ""
                            .CKEY06 = ""
                            .CKEY07 = ""
                            .CKEY08 = ""
                            .CKEY09 = ""
                            .CKEY10 = ""
                        End With
                        ' OPHOTO is the value chosen inside this branch.
                        loStorageParam.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                        ' Example: building B1, unit 1203 and reference OUT-0007 give
                        ' B1_1203_OUT-0007. A blank reference gives B1_1203_.
                        loStorageParam.FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + IIf(Not String.IsNullOrWhiteSpace(loRtn.CREFERENCE_NO), loRtn.CREFERENCE_NO, "")
                        ' Fixed extension for the upload.
                        loStorageParam.FileExtension = "JPG"

                        ' Runs with loConn closed and uses the named connection string.
                        loStorageResult = R_StorageUtility.AddFile(loStorageParam, "R_StorageConnectionString")

                        ' Reopened for the out-detail update.
                        loConn.Open()
                    End If
                End If

                lcStorageID = ""
                If Not String.IsNullOrWhiteSpace(loStorageResult.StorageId) Then
                    ' Example: a returned ID S9 is written as 'S9'.
                    lcStorageID = loStorageResult.StorageId
                Else
                    ' A blank or missing ID becomes ''.
                    lcStorageID = ""
                End If

                ' Updates the out-detail table. The WHERE pair uses the same blank-to-"" fallback
                ' as the business key, so the file and the row stay matched.
                R_ExternalException.R_SP_Init_Exception(loConn)
                'update cstorage id in pmt package out
                lcQuery = String.Format("UPDATE PMT_PACKAGE_OUT_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'",
                                        EscapeSql(lcStorageID), EscapeSql(IIf(Not String.IsNullOrWhiteSpace(loRtn.CREFERENCE_NO), loRtn.CREFERENCE_NO, "")), EscapeSql(IIf(Not String.IsNullOrWhiteSpace(loRtn.CPOSITION_NAME), loRtn.CPOSITION_NAME, "")))
                Try
                    ' The affected-row count is not used.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Recorded. Complete still runs.
                    loEx.Add(ex)
                End Try

                ' Logged after execution.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Reached even with collected errors, which are then raised after the commit.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Logs failures that ended the scope early.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Added to the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if still open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Thrown after cleanup.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Moves an outgoing parcel on through RSP_PM_PROCEED_PACKAGE_OUT, then stores an optional
    ''' photo and sets CSTORAGE_ID on PMT_PACKAGE_OUT_DT. The row is found by the reference number
    ''' and position name the procedure returns.
    ''' </summary>
    Public Sub proceedPackageOut(ByVal poPar As proceedPackageOutDTO)

        ' Collects errors from the procedure, the update and the outer block.
        Dim loEx As New R_Exception
        Dim loResult As List(Of proceedPackageOutResultDTO)
        ' An empty instance that the procedure result replaces.
        Dim loRtn As New RefNoandPosNameDTO
        Dim loRes As List(Of proceedPackageOutResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained outside the Try, so its failure bypasses loEx.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_PROCEED_PACKAGE_OUTResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean
        Dim lcStorageID As String = ""

        Try
            ' Required scope around the procedure, the upload and the update.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Starts tracking for the proceed procedure.
                R_ExternalException.R_SP_Init_Exception(loConn)
                Dim loParamSetvar = New StorageSetupDTO
                ' AddFile replaces it only when a file is stored.
                Dim loStorageResult As R_SaveResult = New R_SaveResult()
                ' Example: company C1, property P1, reference OUT-0007, building B1, unit 1203,
                ' position Lobby, a note and user u1, in that order.
                lcQuery = String.Format("EXECUTE RSP_PM_PROCEED_PACKAGE_OUT
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'" _
                                        , VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CREFERENCE_NO) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CPOSITION_NAME) _
                                        , EscapeSql(poPar.CNOTE) _
                                        , EscapeSql(poPar.CUPDATE_BY))


                Dim lcResult As String = ""
                Try
                    ' No row makes loRtn Nothing, and the first later read of it throws, rolling
                    ' back the scope.
                    loRtn = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault
                Catch ex As Exception
                    ' Recorded only. Later steps still run.
                    loEx.Add(ex)
                End Try

                ' Logged after the call.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Collected without stopping the later steps.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


                ' Without a photo, the update writes ''.
                If poPar.OPHOTO IsNot Nothing Then


                    Dim lcCompanyId As String = ""
                    ' Read from the same key as VAR_CCOMPANY_ID.
                    lcCompanyId = ConfigurationManager.AppSettings("CCOMPANY_ID").ToString

                    '****************************Add Parameter******************************
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = " & "'" & lcCompanyId & "' ")
                    ' Not inside an inner Try. A failure rolls back the scope.
                    loParamSetvar = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault

                    'storage
                    If loParamSetvar IsNot Nothing Then
                        ' Closed for the upload and reopened afterwards for the update.
                        loConn.Close()

                        '***********************************************************************
                        Dim loStorageType As R_EStorageType
                        Dim loProvider As R_EProviderForCloudStorage
                        If loParamSetvar.CSTORAGE_TYPE = "0" Then
                            ' Database storage, with the provider left at its default.
                            loStorageType = R_EStorageType.Database
                        ElseIf loParamSetvar.CSTORAGE_TYPE = "1" Then
                            ' Cloud storage requires the provider check.
                            loStorageType = R_EStorageType.Cloud
                            '***********************************************************************
                            If loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                ' Matched after ToLower and Trim.
                                loProvider = R_EProviderForCloudStorage.AzureDrive
                            ElseIf loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                ' Any casing of "google" selects GoogleDrive.
                                loProvider = R_EProviderForCloudStorage.GoogleDrive
                            Else
                                ' Ends the scope without Complete, so the procedure's changes are
                                ' rolled back.
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        Dim loStorageParam As R_AddParameter = New R_AddParameter
                        With loStorageParam
                            ' The update user is recorded on the file.
                            .UserId = poPar.CUPDATE_BY
                            .StorageType = loStorageType
                            .ProviderCloudStorage = loProvider
                            With .BusinessKeyParameter
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                ' Ties the file to the outgoing detail table that the update below
                                ' writes.
                                .CDATA_TYPE = "PMT_PACKAGE_OUT_DT"
                                ' From the procedure result, matching the WHERE pair below.
                                .CKEY01 = loRtn.CREFERENCE_NO
                                .CKEY02 = loRtn.CPOSITION_NAME
                                .CKEY03 = ""
                                .CKEY04 = ""
                                .CKEY05 = ""
                                .CKEY06 = ""
                                .CKEY07 = ""
                                .CKEY08 = ""
                                .CKEY09 = ""
                                .CKEY10 = ""
                            End With
                            ' OPHOTO is the value chosen here.
                            .UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' Example: B1, 1203 and returned reference OUT-0007 give
                            ' B1_1203_OUT-0007.
                            .FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + loRtn.CREFERENCE_NO
                            .FileExtension = "JPG"
                        End With

                        ' Uses the named connection string while loConn is closed.
                        loStorageResult = R_StorageUtility.AddFile(loStorageParam, "R_StorageConnectionString")

                        ' Reopened for the update.
                        loConn.Open()
                    End If
                End If

                lcStorageID = ""
                If Not String.IsNullOrWhiteSpace(loStorageResult.StorageId) Then
                    ' A non-blank ID is written unchanged.
                    lcStorageID = loStorageResult.StorageId
                Else
                    ' A blank ID is written as ''.
                    lcStorageID = ""
                End If

                'update cstorage id in pmt package out
                R_ExternalException.R_SP_Init_Exception(loConn)
                ' Without a photo, CSTORAGE_ID is written as ''.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_OUT_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'",
                                        EscapeSql(lcStorageID), EscapeSql(loRtn.CREFERENCE_NO), EscapeSql(loRtn.CPOSITION_NAME))

                Try
                    ' The affected-row count is not checked.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Recorded. Complete still runs.
                    loEx.Add(ex)
                End Try

                ' Logged after execution.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If
                ' Called even when loEx holds errors, so the changes are kept and the errors are
                ' thrown afterwards.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Logs failures that skipped Complete.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only an open connection.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Thrown after the connection is released.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Cancels an outgoing parcel. Unlike cancelPackageIn, it passes CCANCEL_NOTE as the seventh of
    ''' eight arguments.
    ''' </summary>
    Public Sub cancelPackageOut(ByVal poPar As cancelPackageOutDTO)

        ' Collects the cancel call's failure and its reported state.
        Dim loEx As New R_Exception
        Dim loResult As List(Of cancelPackageOutResultDTO)
        Dim loRtn As cancelPackageOutResultDTO
        Dim loRes As List(Of cancelPackageOutResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained outside the Try, so a failure bypasses loEx.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_CANCEL_PACKAGE_OUTResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean

        Try
            ' The scope covers only this one procedure call.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Starts tracking for the cancel procedure.
                R_ExternalException.R_SP_Init_Exception(loConn)


                ' Example: company C1, property P1, reference OUT-0007, building B1, unit 1203,
                ' position Lobby, the cancel note and user u1, in that order.
                lcQuery = String.Format("EXECUTE RSP_PM_CANCEL_PACKAGE_OUT
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'", VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CREFERENCE_NO) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CPOSITION_NAME) _
                                        , EscapeSql(poPar.CCANCEL_NOTE) _
                                        , EscapeSql(poPar.CUPDATE_BY))


                Try
                    ' Executed as a non-query, so any rows the procedure returns are ignored.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Recorded. Complete below is still reached.
                    loEx.Add(ex)
                End Try

                ' Logged after the call.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Collected before Complete. Errors gathered here are thrown only after the scope
                ' ends.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Called even when loEx holds errors. The cancel is then kept and the caller still
                ' gets the exception.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Reached when something in the scope threw, so nothing was committed.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Added to the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Raises the errors after cleanup.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Filters outgoing parcels the same way getPriorityPackageInList filters incoming ones,
    ''' including position name and the date range.
    ''' </summary>
    Public Function getPriorityPackageOutList(ByVal poPar As getPriorityPackageOutListDTO) As List(Of getPriorityPackageOutListResultDTO)

        ' Error collector for the outgoing list.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getPriorityPackageOutListResultDTO)
        Dim loRtn As getPriorityPackageOutListResultDTO
        Dim loRes As List(Of getPriorityPackageOutListResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try, outside loEx.
        loConn = loDb.GetConnection(lcCon)
        Dim loResultEx As New RSP_PM_GET_PRRTY_PKG_OUT_LISTResources.Resources_Dummy_Class()

        Try

            ' Starts tracking for the list procedure.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Example: company C1, property P1, building B1, position Lobby, category Box and the
            ' two date strings, in that order.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_OUT_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID), EscapeSql(poPar.CPOSITION_NAME), EscapeSql(poPar.CPACKAGE_CATEGORY), EscapeSql(poPar.CPACKAGE_DATE_FROM), EscapeSql(poPar.CPACKAGE_DATE_TO))

            Try
                ' Rows are mapped to getPriorityPackageOutListResultDTO.
                loResult = loDb.SqlExecObjectQuery(Of getPriorityPackageOutListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded only.
                loEx.Add(ex)
            End Try

            ' Logged after the call.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Collected before Finally.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
        Catch ex As Exception
            ' Outer-catch logging.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Throws after cleanup if anything failed.
        loEx.ThrowExceptionIfErrors()

        ' The matching outgoing parcels.
        Return loResult
    End Function
    ''' <summary>
    ''' The result-set order differs from getPackageInDetail. Here table2 is tower, table3 is
    ''' central and table4 is expedition. Swapping table2 and table3 would map the wrong rows
    ''' without raising an error.
    ''' </summary>
    Public Function getPackageOutDetail(ByVal poPar As getPackageOutDetailDTO) As getPackageOutDetailResultDTO_V2

        ' Collects failures from connection, query, mapping and state.
        Dim loEx As New R_Exception
        ' The returned object, whose four parts are filled below.
        Dim loResult As New getPackageOutDetailResultDTO_V2
        Dim lcQuery As String = ""
        ' Stays Nothing when SqlExecMultiResult throws.
        Dim loData As DataSet
        Dim loDb As New R_Db()
        ' Nothing if GetConnection fails, which the Finally test covers.
        Dim loConn As DbConnection
        Dim loResultHead As New getPackageOutHeaderDetailData_V2
        Dim loResultCentral As New getPackageOutCentralDetailData_V2
        Dim loResultTower As New getPackageOutTowerDetailData_V2
        ' Used only when loData is Nothing. Otherwise FirstOrDefault replaces it.
        Dim loResultExpedition As New getPackageOutExpeditionDetailData_V2
        Dim loResultEx As New RSP_PM_GET_PACKAGE_OUT_DETAILResources.Resources_Dummy_Class()

        Try
            ' Inside the Try, so a connection failure is collected.
            loConn = loDb.GetConnection("")
            R_ExternalException.R_SP_Init_Exception(loConn)

            ' Example: company C1, property P1 and reference OUT-0007 give 'C1','P1','OUT-0007'.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PACKAGE_OUT_DETAIL_V2 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CREFERENCE_NO))

            Try
                ' The four names are assigned to the result sets in the order the procedure
                ' returns them, and 600 is passed through as the numeric argument.
                loData = loDb.SqlExecMultiResult(lcQuery, loConn, False, 600, "table1", "table2", "table3", "table4")
            Catch ex As Exception
                ' Recorded, so mapping is skipped.
                loEx.Add(ex)
            End Try

            ' Logged after the call.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

            If loData IsNot Nothing Then
                ' Only the first row of each set is kept.
                loResultHead = R_Utility.R_ConvertTo(Of getPackageOutHeaderDetailData_V2)(loData.Tables("table1")).FirstOrDefault
                ' Tower comes from table2 here.
                loResultTower = R_Utility.R_ConvertTo(Of getPackageOutTowerDetailData_V2)(loData.Tables("table2")).FirstOrDefault
                ' Central comes from table3 here.
                loResultCentral = R_Utility.R_ConvertTo(Of getPackageOutCentralDetailData_V2)(loData.Tables("table3")).FirstOrDefault
                ' The fourth set is the expedition part.
                loResultExpedition = R_Utility.R_ConvertTo(Of getPackageOutExpeditionDetailData_V2)(loData.Tables("table4")).FirstOrDefault
            End If

            ' Each missing row becomes an empty object, so every part the caller reads is always
            ' present.
            loResult.getPackageHeaderDetail = IIf(loResultHead Is Nothing, New getPackageOutHeaderDetailData_V2, loResultHead)
            ' IIf returns Object, which is converted to the property type on assignment.
            loResult.getPackageTowerDetail = IIf(loResultTower Is Nothing, New getPackageOutTowerDetailData_V2, loResultTower)
            ' An empty central object is stored when table3 had no row.
            loResult.getPackageCentralDetail = IIf(loResultCentral Is Nothing, New getPackageOutCentralDetailData_V2, loResultCentral)
            ' The expedition part follows the same rule.
            loResult.getPackageExpeditionDetail = IIf(loResultExpedition Is Nothing, New getPackageOutExpeditionDetailData_V2, loResultExpedition)

            ' Skipped when mapping threw, because control then goes to the outer Catch.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Logs connection, mapping or state failures.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins any earlier error.
            loEx.Add(ex)
        Finally
            ' Needed because loConn is Nothing when the connection was never obtained.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Throws before the Return whenever anything failed.
        loEx.ThrowExceptionIfErrors()

        ' The assembled outgoing detail.
        Return loResult

    End Function
    ''' <summary>
    ''' Same argument layout as the incoming CT list, with CPACKAGE_ORDER_TYPE last.
    ''' </summary>
    Public Function getPriorityPackageOutCTList(ByVal poPar As getPriorityPackageOutCTListDTO_V2) As List(Of getPriorityPackageOutCTListResultDTO_V2)

        ' Error collector for the outgoing CT list.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getPriorityPackageOutCTListResultDTO_V2)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try, outside loEx.
        loConn = loDb.GetConnection(lcCon)

        Try

            ' Starts tracking for the V2 procedure.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Example: company C1, property P1, building B1, category Box, the two date strings
            ' and order type N, in that order.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_OUT_CT_LIST_V2 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID), EscapeSql(poPar.CPACKAGE_CATEGORY), EscapeSql(poPar.CPACKAGE_DATE_FROM), EscapeSql(poPar.CPACKAGE_DATE_TO), EscapeSql(poPar.CPACKAGE_ORDER_TYPE))

            Try
                ' Rows are mapped to the outgoing CT result type.
                loResult = loDb.SqlExecObjectQuery(Of getPriorityPackageOutCTListResultDTO_V2)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded only.
                loEx.Add(ex)
            End Try

            ' Logged after the call.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Collected before Finally.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
        Catch ex As Exception
            ' Outer-catch logging.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Throws after cleanup.
        loEx.ThrowExceptionIfErrors()

        ' The matching parcels from the CT procedure.
        Return loResult
    End Function
    ''' <summary>
    ''' Same arguments as getPriorityPackageOutCTList. Only the procedure differs.
    ''' </summary>
    Public Function getPriorityPackageOutEXList(ByVal poPar As getPriorityPackageOutEXListDTO_V2) As List(Of getPriorityPackageOutEXListResultDTO_V2)

        ' Error collector for the EX list.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getPriorityPackageOutEXListResultDTO_V2)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try, so its failure bypasses loEx.
        loConn = loDb.GetConnection(lcCon)

        Try

            ' Starts tracking for this procedure.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Seven arguments in the CT layout, with the order type last.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_OUT_EX_LIST_V2 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID), EscapeSql(poPar.CPACKAGE_CATEGORY), EscapeSql(poPar.CPACKAGE_DATE_FROM), EscapeSql(poPar.CPACKAGE_DATE_TO), EscapeSql(poPar.CPACKAGE_ORDER_TYPE))

            Try
                ' Rows are mapped to the EX result type.
                loResult = loDb.SqlExecObjectQuery(Of getPriorityPackageOutEXListResultDTO_V2)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded only.
                loEx.Add(ex)
            End Try

            ' Logged after the call.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Read while loConn is still open.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
        Catch ex As Exception
            ' Outer-catch logging.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Added to the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Throws after cleanup.
        loEx.ThrowExceptionIfErrors()

        ' The matching parcels from the EX procedure.
        Return loResult
    End Function
    ''' <summary>
    ''' Same arguments as getPriorityPackageOutCTList. Only the procedure differs.
    ''' </summary>
    Public Function getPriorityPackageOutTWList(ByVal poPar As getPriorityPackageOutTWListDTO_V2) As List(Of getPriorityPackageOutTWListResultDTO_V2)

        ' Error collector for the outgoing TW list.
        Dim loEx As New R_Exception
        Dim loResult As List(Of getPriorityPackageOutTWListResultDTO_V2)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""


        ' Obtained before the Try, outside loEx.
        loConn = loDb.GetConnection(lcCon)

        Try

            ' Starts tracking for this procedure.
            R_ExternalException.R_SP_Init_Exception(loConn)


            ' Same seven arguments as the outgoing CT list, in the same order.
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_OUT_TW_LIST_V2
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSql(poPar.CPROPERTY_ID), EscapeSql(poPar.CBUILDING_ID), EscapeSql(poPar.CPACKAGE_CATEGORY), EscapeSql(poPar.CPACKAGE_DATE_FROM), EscapeSql(poPar.CPACKAGE_DATE_TO), EscapeSql(poPar.CPACKAGE_ORDER_TYPE))

            Try
                ' Rows are mapped to the outgoing TW result type.
                loResult = loDb.SqlExecObjectQuery(Of getPriorityPackageOutTWListResultDTO_V2)(lcQuery, loConn, False)
            Catch ex As Exception
                ' Recorded only.
                loEx.Add(ex)
            End Try

            ' Logged after the call.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            ' Collected before Finally.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
        Catch ex As Exception
            ' Outer-catch logging.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Throws after cleanup.
        loEx.ThrowExceptionIfErrors()

        ' The matching parcels from the TW procedure.
        Return loResult
    End Function
    ''' <summary>
    ''' Runs RSP_PM_CMPLT_FROM_TWR_PKG_OUT, then stores an optional photo and sets CSTORAGE_ID on
    ''' the row matching the returned reference number and position name.
    ''' </summary>
    Public Sub completePackageOutFromTower(ByVal poPar As completePackageOutFromTowerDTO)
        ' Collects errors from the procedure, the update and the outer block.
        Dim loEx As New R_Exception
        Dim loResult As List(Of completePackageOutFromTowerResultDTO)
        ' Empty until the procedure result replaces it.
        Dim loRtn As New RefNoandPosNameDTO
        Dim loRes As List(Of completePackageOutFromTowerResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained outside the Try, so its failure reaches the caller directly.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_CMPLT_FROM_TWR_PKG_OUTResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean
        Dim lcStorageID As String = ""

        Try
            ' Required scope around the completion, the upload and the update.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Paired with the R_SP_Get_Exception call after the procedure.
                R_ExternalException.R_SP_Init_Exception(loConn)
                Dim loParamSetvar = New StorageSetupDTO
                ' AddFile replaces it only when a file is stored.
                Dim loStorageResult As R_SaveResult = New R_SaveResult()
                ' Example: company C1, property P1, reference OUT-0007, building B1, unit 1203,
                ' position Lobby, a note and user u1, in that order.
                lcQuery = String.Format("EXECUTE RSP_PM_CMPLT_FROM_TWR_PKG_OUT
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'" _
                                        , VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CREFERENCE_NO) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CPOSITION_NAME) _
                                        , EscapeSql(poPar.CNOTE) _
                                        , EscapeSql(poPar.CUPDATE_BY))


                Dim lcResult As String = ""
                Try
                    ' No row makes loRtn Nothing, and the scope rolls back at the first read of
                    ' it.
                    loRtn = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault
                Catch ex As Exception
                    ' Recorded. Later steps still run.
                    loEx.Add(ex)
                End Try
                ' Logged after the call.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Collected without stopping the later steps.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


                ' Without a photo, the update writes ''.
                If poPar.OPHOTO IsNot Nothing Then


                    Dim lcCompanyId As String = ""
                    ' The same key as VAR_CCOMPANY_ID.
                    lcCompanyId = ConfigurationManager.AppSettings("CCOMPANY_ID").ToString

                    '****************************Add Parameter******************************
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = " & "'" & lcCompanyId & "' ")
                    ' Outside an inner Try. A failure rolls back the scope.
                    loParamSetvar = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault

                    'storage
                    If loParamSetvar IsNot Nothing Then
                        ' Closed for the storage call and reopened after it.
                        loConn.Close()

                        '***********************************************************************
                        Dim loStorageType As R_EStorageType
                        Dim loProvider As R_EProviderForCloudStorage
                        If loParamSetvar.CSTORAGE_TYPE = "0" Then
                            ' Database storage, with the provider left at its default.
                            loStorageType = R_EStorageType.Database
                        ElseIf loParamSetvar.CSTORAGE_TYPE = "1" Then
                            ' Cloud storage, so the provider is checked.
                            loStorageType = R_EStorageType.Cloud
                            '***********************************************************************
                            If loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                ' Matched after ToLower and Trim.
                                loProvider = R_EProviderForCloudStorage.AzureDrive
                            ElseIf loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                ' Any casing of "google" selects GoogleDrive.
                                loProvider = R_EProviderForCloudStorage.GoogleDrive
                            Else
                                ' Ends the scope without Complete, so the completion is rolled
                                ' back.
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        Dim loStorageParam As R_AddParameter = New R_AddParameter
                        With loStorageParam
                            ' The update user is recorded on the file.
                            .UserId = poPar.CUPDATE_BY
                            .StorageType = loStorageType
                            .ProviderCloudStorage = loProvider
                            With .BusinessKeyParameter
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                ' The data type and key pair match the table and WHERE clause of
                                ' the update below.
                                .CDATA_TYPE = "PMT_PACKAGE_OUT_DT"
                                ' The returned reference, shared with the update's WHERE clause.
                                .CKEY01 = loRtn.CREFERENCE_NO
                                .CKEY02 = loRtn.CPOSITION_NAME
                                .CKEY03 = ""
                                .CKEY04 = ""
                                .CKEY05 = ""
                                .CKEY06 = ""
                                .CKEY07 = ""
                                .CKEY08 = ""
                                .CKEY09 = ""
                                .CKEY10 = ""
                            End With
                            ' OPHOTO is the value chosen here.
                            .UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' Example: B1, 1203 and reference OUT-0007 give B1_1203_OUT-0007.
                            .FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + loRtn.CREFERENCE_NO
                            .FileExtension = "JPG"
                        End With

                        ' Runs with loConn closed and uses the named connection string.
                        loStorageResult = R_StorageUtility.AddFile(loStorageParam, "R_StorageConnectionString")

                        ' Reopened for the update.
                        loConn.Open()
                    End If
                End If

                lcStorageID = ""
                If Not String.IsNullOrWhiteSpace(loStorageResult.StorageId) Then
                    ' A non-blank ID is written unchanged.
                    lcStorageID = loStorageResult.StorageId
                Else
                    ' A blank ID is written as ''.
                    lcStorageID = ""
                End If

                'update cstorage id in pmt package out
                R_ExternalException.R_SP_Init_Exception(loConn)
                ' Without a photo, CSTORAGE_ID is written as ''.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_OUT_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'",
                                        EscapeSql(lcStorageID), EscapeSql(loRtn.CREFERENCE_NO), EscapeSql(loRtn.CPOSITION_NAME))
                Try
                    ' The affected-row count is not used.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Recorded. Complete still runs.
                    loEx.Add(ex)
                End Try

                ' Logged after execution.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If


                ' Reached even when loEx holds errors, which are then thrown after the commit.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Logs failures that skipped Complete.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only an open connection.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Raises all collected errors after cleanup.
        loEx.ThrowExceptionIfErrors()

    End Sub
    ''' <summary>
    ''' Runs RSP_PM_BYPS_MANUAL_PKG_IN for an incoming parcel, then attaches an optional photo keyed
    ''' by the returned reference number and position name.
    ''' </summary>
    Public Sub bypassManualPackageIn(ByVal poPar As bypassManualPackageInDTO)

        ' Collects errors from the bypass procedure, the update and the outer block.
        Dim loEx As New R_Exception
        Dim loResult As List(Of bypassManualPackageInResultDTO)
        ' Empty until the procedure result replaces it.
        Dim loRtn As New RefNoandPosNameDTO
        Dim loRes As List(Of bypassManualPackageInResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained outside the Try, so its failure bypasses loEx.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_BYPS_MANUAL_PKG_INResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean
        Dim lcStorageID As String = ""

        Try
            ' Required scope around the bypass, the upload and the update.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Starts tracking for the bypass procedure.
                R_ExternalException.R_SP_Init_Exception(loConn)
                Dim loParamSetvar = New StorageSetupDTO
                ' Keeps an empty StorageId when no file is stored.
                Dim loStorageResult As R_SaveResult = New R_SaveResult()
                ' Example: company C1, property P1, reference PKG-0001, building B1, unit 1203,
                ' position Lobby, a note and user u1, in that order.
                lcQuery = String.Format("EXECUTE RSP_PM_BYPS_MANUAL_PKG_IN 
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'" _
                                        , VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CREFERENCE_NO) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CPOSITION_NAME) _
                                        , EscapeSql(poPar.CNOTE) _
                                        , EscapeSql(poPar.CUPDATE_BY))


                Dim lcResult As String = ""
                Try
                    ' No row makes loRtn Nothing, and the first later read of it ends the scope
                    ' without Complete.
                    loRtn = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault
                Catch ex As Exception
                    ' Recorded. The photo and update steps still run.
                    loEx.Add(ex)
                End Try

                ' Logged after the call.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Collected without stopping the later steps.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

                ' Without a photo, the update writes ''.
                If poPar.OPHOTO IsNot Nothing Then

                    Dim lcCompanyId As String = ""
                    ' The same key as VAR_CCOMPANY_ID.
                    lcCompanyId = ConfigurationManager.AppSettings("CCOMPANY_ID").ToString

                    '****************************Add Parameter******************************
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = " & "'" & lcCompanyId & "' ")
                    ' Outside an inner Try. A failure rolls back the scope.
                    loParamSetvar = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault

                    'storage
                    If loParamSetvar IsNot Nothing Then
                        ' Closed for the storage call and reopened after it.
                        loConn.Close()

                        '***********************************************************************
                        Dim loStorageType As R_EStorageType
                        Dim loProvider As R_EProviderForCloudStorage
                        If loParamSetvar.CSTORAGE_TYPE = "0" Then
                            ' Database storage, with the provider left at its default.
                            loStorageType = R_EStorageType.Database
                        ElseIf loParamSetvar.CSTORAGE_TYPE = "1" Then
                            ' Cloud storage requires the provider check.
                            loStorageType = R_EStorageType.Cloud
                            '***********************************************************************
                            If loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                ' Matched after folding case and trimming.
                                loProvider = R_EProviderForCloudStorage.AzureDrive
                            ElseIf loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                ' Any casing of "google" selects GoogleDrive.
                                loProvider = R_EProviderForCloudStorage.GoogleDrive
                            Else
                                ' Ends the scope without Complete, so the bypass is rolled back.
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        Dim loStorageParam As R_AddParameter = New R_AddParameter
                        With loStorageParam
                            ' The update user is recorded on the file.
                            .UserId = poPar.CUPDATE_BY
                            .StorageType = loStorageType
                            .ProviderCloudStorage = loProvider
                            With .BusinessKeyParameter
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                ' Incoming detail data type, matching the table of the update
                                ' below.
                                .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                                ' The returned reference, shared with the WHERE clause.
                                .CKEY01 = loRtn.CREFERENCE_NO
                                .CKEY02 = loRtn.CPOSITION_NAME
                                .CKEY03 = ""
                                .CKEY04 = ""
                                .CKEY05 = ""
                                .CKEY06 = ""
                                .CKEY07 = ""
                                .CKEY08 = ""
                                .CKEY09 = ""
                                .CKEY10 = ""
                            End With
                            ' OPHOTO is the value chosen here.
                            .UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' Example: B1, 1203 and reference PKG-0001 give B1_1203_PKG-0001.
                            .FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + loRtn.CREFERENCE_NO
                            .FileExtension = "JPG"
                        End With

                        ' Runs with loConn closed and uses the named connection string.
                        loStorageResult = R_StorageUtility.AddFile(loStorageParam, "R_StorageConnectionString")

                        ' Reopened for the update.
                        loConn.Open()
                    End If
                End If

                lcStorageID = ""
                If Not String.IsNullOrWhiteSpace(loStorageResult.StorageId) Then
                    ' A non-blank ID is written unchanged.
                    lcStorageID = loStorageResult.StorageId
                Else
                    ' A blank ID is written as ''.
                    lcStorageID = ""
                End If

                'update cstorage id in pmt package in
                R_ExternalException.R_SP_Init_Exception(loConn)
                ' Without a photo, CSTORAGE_ID is written as ''.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_IN_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'",
                                        EscapeSql(lcStorageID), EscapeSql(loRtn.CREFERENCE_NO), EscapeSql(loRtn.CPOSITION_NAME))

                Try
                    ' The affected-row count is not checked.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Recorded. Complete still runs.
                    loEx.Add(ex)
                End Try

                ' Logged after execution.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If


                ' Reached even with collected errors, which are thrown after the commit.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Logs failures that skipped Complete.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Thrown after cleanup.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Runs RSP_PM_BYPS_DISCARD_PKG_IN for an incoming parcel, with the same optional photo and
    ''' CSTORAGE_ID steps as bypassManualPackageIn.
    ''' </summary>
    Public Sub bypassDiscardPackageIn(ByVal poPar As bypassDiscardPackageInDTO)

        ' Collects errors from the discard procedure, the update and the outer block.
        Dim loEx As New R_Exception
        Dim loResult As List(Of bypassDiscardPackageInResultDTO)
        ' Empty until the procedure result replaces it.
        Dim loRtn As New RefNoandPosNameDTO
        Dim loRes As List(Of bypassDiscardPackageInResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcCon As String = ""
        ' Obtained outside the Try, so its failure reaches the caller directly.
        loConn = loDb.GetConnection(lcCon)

        loCmd = loDb.GetCommand
        Dim loResultEx As New RSP_PM_BYPS_DISCARD_PKG_INResources.Resources_Dummy_Class()

        Dim lcOri As String = ""
        Dim llParam As Boolean
        Dim lcStorageID As String = ""

        Try
            ' Required scope around the discard, the upload and the update.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                ' Starts tracking for the discard procedure.
                R_ExternalException.R_SP_Init_Exception(loConn)
                Dim loParamSetvar = New StorageSetupDTO
                ' AddFile replaces it only when a file is stored.
                Dim loStorageResult As R_SaveResult = New R_SaveResult()
                ' Example: company C1, property P1, reference PKG-0001, building B1, unit 1203,
                ' position Lobby, a note and user u1. The layout matches the manual bypass.
                lcQuery = String.Format("EXECUTE RSP_PM_BYPS_DISCARD_PKG_IN 
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'" _
                                        , VAR_CCOMPANY_ID _
                                        , EscapeSql(poPar.CPROPERTY_ID) _
                                        , EscapeSql(poPar.CREFERENCE_NO) _
                                        , EscapeSql(poPar.CBUILDING_ID) _
                                        , EscapeSql(poPar.CUNIT_ID) _
                                        , EscapeSql(poPar.CPOSITION_NAME) _
                                        , EscapeSql(poPar.CNOTE) _
                                        , EscapeSql(poPar.CUPDATE_BY))


                Dim lcResult As String = ""
                Try
                    ' No row makes loRtn Nothing, and the first later read of it ends the scope
                    ' without Complete.
                    loRtn = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault
                Catch ex As Exception
                    ' Recorded. Later steps still run.
                    loEx.Add(ex)
                End Try

                ' Logged after the call.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Collected without stopping the later steps.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

                ' Without a photo, the update writes ''.
                If poPar.OPHOTO IsNot Nothing Then

                    Dim lcCompanyId As String = ""
                    ' The same key as VAR_CCOMPANY_ID.
                    lcCompanyId = ConfigurationManager.AppSettings("CCOMPANY_ID").ToString

                    '****************************Add Parameter******************************
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = " & "'" & lcCompanyId & "' ")
                    ' Outside an inner Try. A failure rolls back the scope.
                    loParamSetvar = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault

                    'storage
                    If loParamSetvar IsNot Nothing Then
                        ' Closed for the storage call and reopened after it.
                        loConn.Close()

                        '***********************************************************************
                        Dim loStorageType As R_EStorageType
                        Dim loProvider As R_EProviderForCloudStorage
                        If loParamSetvar.CSTORAGE_TYPE = "0" Then
                            ' Database storage, with the provider left at its default.
                            loStorageType = R_EStorageType.Database
                        ElseIf loParamSetvar.CSTORAGE_TYPE = "1" Then
                            ' Cloud storage requires the provider check.
                            loStorageType = R_EStorageType.Cloud
                            '***********************************************************************
                            If loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                ' Matched after ToLower and Trim.
                                loProvider = R_EProviderForCloudStorage.AzureDrive
                            ElseIf loParamSetvar.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                ' Any casing of "google" selects GoogleDrive.
                                loProvider = R_EProviderForCloudStorage.GoogleDrive
                            Else
                                ' Ends the scope without Complete, so the discard is rolled back.
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        Dim loStorageParam As R_AddParameter = New R_AddParameter
                        With loStorageParam
                            ' The update user is recorded on the file.
                            .UserId = poPar.CUPDATE_BY
                            .StorageType = loStorageType
                            .ProviderCloudStorage = loProvider
                            With .BusinessKeyParameter
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                ' Incoming detail data type, matching the update's table.
                                .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                                ' The returned reference, shared with the WHERE clause below.
                                .CKEY01 = loRtn.CREFERENCE_NO
                                .CKEY02 = loRtn.CPOSITION_NAME
                                .CKEY03 = ""
                                .CKEY04 = ""
                                .CKEY05 = ""
                                .CKEY06 = ""
                                .CKEY07 = ""
                                .CKEY08 = ""
                                .CKEY09 = ""
                                .CKEY10 = ""
                            End With
                            ' OPHOTO is the value chosen here.
                            .UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' Example: B1, 1203 and reference PKG-0001 give B1_1203_PKG-0001.
                            .FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + loRtn.CREFERENCE_NO
                            .FileExtension = "JPG"
                        End With

                        ' Runs with loConn closed and uses the named connection string.
                        loStorageResult = R_StorageUtility.AddFile(loStorageParam, "R_StorageConnectionString")

                        ' Reopened for the update.
                        loConn.Open()
                    End If
                End If

                lcStorageID = ""
                If Not String.IsNullOrWhiteSpace(loStorageResult.StorageId) Then
                    ' A non-blank ID is written unchanged.
                    lcStorageID = loStorageResult.StorageId
                Else
                    ' A blank ID is written as ''.
                    lcStorageID = ""
                End If

                'update cstorage id in pmt package in
                R_ExternalException.R_SP_Init_Exception(loConn)
                ' Without a photo, CSTORAGE_ID is written as ''.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_IN_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'",
                                        EscapeSql(lcStorageID), EscapeSql(loRtn.CREFERENCE_NO), EscapeSql(loRtn.CPOSITION_NAME))

                Try
                    ' The affected-row count is not used.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    ' Recorded. Complete still runs.
                    loEx.Add(ex)
                End Try

                ' Logged after execution.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If


                ' Reached even with collected errors, which are thrown after the commit.
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Logs failures that skipped Complete.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Joins the collected errors.
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    ' Closes only if open.
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Raises all collected errors after cleanup.
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Makes a value fit inside a single-quoted T-SQL literal by doubling each quote. For example,
    ''' Bay 3's shelf becomes Bay 3''s shelf, so '{0}' expands to 'Bay 3''s shelf'. Nothing comes
    ''' back as Nothing, and String.Format writes that as an empty string, so a missing field
    ''' reaches the procedure as '' rather than NULL. Values that are not strings go through
    ''' ToString first.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal poValue As Object) As String
        ' Checked first, because calling ToString on Nothing would throw.
        If poValue Is Nothing Then
            Return Nothing
        End If
        ' Only the single quote is changed, and every other character passes through. Example:
        ' it's becomes it''s, and the number 5 becomes "5" with nothing to double.
        Return poValue.ToString().Replace("'", "''")
    End Function
End Class
