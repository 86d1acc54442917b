' Serves a package desk for incoming and outgoing parcels by running stored procedures and plain
' SQL through R_Db, plus storage calls for package photos. Each public method opens its own
' connection, collects the exceptions from its work into one R_Exception, closes the connection in
' Finally, and only then raises what it collected, so the connection is already released when a
' caller sees an error. Lookups map rows to result DTOs and return lists or single rows. Writes
' run inside a TransactionScope. Writes that take a photo first let the procedure create or move
' the record, then upload the photo keyed by the returned reference number, then write the storage
' id back into CSTORAGE_ID.
Imports System.Transactions
Imports R_Common
Imports R_BackEnd
Imports R_StorageCommon


''' <summary>
''' The only state held is VAR_CCOMPANY_ID. Every method builds its own R_Db and connection, so
''' calls on one instance share no database state.
''' </summary>
Public Class PackageManagementCLS

    ''' <summary>
    ''' Read once, when the instance is constructed. If the CCOMPANY_ID key is absent, AppSettings
    ''' returns Nothing and ToString throws, so construction itself fails. The field is public, so a
    ''' caller that overwrites it changes the company id for all later calls on this instance. It is
    ''' the first positional value for most of the procedures below.
    ''' </summary>
    Public VAR_CCOMPANY_ID As String = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString()

    ''' <summary>
    ''' Doubles each single quote so a value stays inside the '...' literal that every query wraps
    ''' around it. For example, the note It's fragile becomes It''s fragile, which SQL reads back as
    ''' It's fragile. Nothing passes through unchanged, and String.Format renders a Nothing argument
    ''' as an empty string, so a missing DTO field reaches the procedure as ''.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal pcValue As String) As String
        If pcValue Is Nothing Then
            Return pcValue
        End If
        Return pcValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the category rows of RSP_PM_GET_PACKAGE_CATEGORIES, the only call here with no
    ''' parameters at all, not even the company id. The other list lookups follow its shape:
    ''' connect, init, query in an inner Try, collect, release, throw, return.
    ''' </summary>
    Public Function getPackageCategoriesList() As List(Of getPackageCategoriesListResultDTO)

        Dim loEx As New R_Exception
        ' Left unassigned on purpose. If the query throws, loEx holds the error and
        ' ThrowExceptionIfErrors leaves the method before this value could be returned.
        Dim loRtn As List(Of getPackageCategoriesListResultDTO)
        Dim loRes As New RSP_PM_GET_PACKAGE_CATEGORIESResources.Resources_Dummy_Class()
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        ' Called outside the Try. If GetConnection throws, the exception leaves the method
        ' directly, not through loEx, and the Finally below is never entered.
        loConn = loDb.GetConnection()

        Try
            ' Brackets the procedure call together with R_SP_Get_Exception further down. The init
            ' call runs on this connection before the procedure, and the later get call returns
            ' what it gathered; that return value is added to loEx.
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = "EXECUTE RSP_PM_GET_PACKAGE_CATEGORIES "

            ' The inner Try records a failing query and still lets R_SP_Get_Exception run
            ' afterwards, so a thrown exception and the procedure's own reported errors reach the
            ' caller in the same R_Exception.
            Try
                loRtn = loDb.SqlExecObjectQuery(Of getPackageCategoriesListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            ' Added whether the query succeeded or threw, which is why it sits outside the inner
            ' Try.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            ' Catches failures of the init call or of building the query string, which the inner
            ' Try does not cover.
            loEx.Add(ex)
        Finally
            ' Runs on success and failure alike. Close is called only when the state is not
            ' already Closed, then Dispose releases the connection and the local is cleared. This
            ' is the same release step every method in this class ends with.
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Raises every collected error as one exception, after the connection is gone. With
        ' nothing collected, execution continues to the Return.
        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function

    ''' <summary>
    ''' Lists tenant packages, filtered by property, building, unit, position name and package type.
    ''' The values are positional, so the order company id, CPROPERTY_ID, CBUILDING_ID, CUNIT_ID,
    ''' CPOSITION_NAME, CPACKAGE_TYPE must match the procedure's parameter order exactly.
    ''' </summary>
    Public Function getTenantPackageList(ByVal poPar As getTenantPackageListDTO) As List(Of getTenantPackageListResultDTO)

        Dim loEx As New R_Exception
        Dim loRtn As List(Of getTenantPackageListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        ' As in getPackageCategoriesList, the connection is obtained before the Try, so a
        ' connection failure is thrown straight to the caller.
        loConn = loDb.GetConnection()
        Dim loRes As New RSP_PM_GET_TENANT_PACKAGE_LISTResources.Resources_Dummy_Class()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_TENANT_PACKAGE_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CUNIT_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CPACKAGE_TYPE))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getTenantPackageListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            ' Appended after the inner Try, so a thrown exception and a procedure-reported error
            ' can both be present in loEx.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Throws before the Return when anything was collected, so a partly filled list never
        ' reaches the caller.
        loEx.ThrowExceptionIfErrors()

        Return loRtn

    End Function

    ''' <summary>
    ''' Reads one property's parameter row through RSP_PM_GET_SYSTEM_PARAMETER. Unlike most calls
    ''' here, it passes only the escaped property id and no company id.
    ''' </summary>
    Public Function getSystemParameter(ByVal poPar As getSystemParameterDTO) As getSystemParameterResultDTO
        Dim loDb As R_Db
        Dim loConn As Common.DbConnection
        Dim lcQuery As String
        Dim loEx As New R_Exception
        ' Starts as an empty DTO. When the procedure returns no rows, FirstOrDefault replaces it
        ' with Nothing, so callers must handle Nothing. The empty DTO survives only when the query
        ' throws, and in that case ThrowExceptionIfErrors fires before the Return.
        Dim loRtn As New getSystemParameterResultDTO

        Try
            ' Here R_Db and the connection are created inside the Try, so a failing GetConnection
            ' is recorded in loEx. loConn then stays Nothing and the Finally skips it.
            loDb = New R_Db()
            loConn = loDb.GetConnection()
            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_PM_GET_SYSTEM_PARAMETER '{0}'", EscapeSqlValue(poPar.CPROPERTY_ID))
            Try
                ' Only the first returned row is kept; any further rows are ignored.
                loRtn = loDb.SqlExecObjectQuery(Of getSystemParameterResultDTO)(lcQuery, loConn, False).FirstOrDefault()
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function

    ''' <summary>
    ''' Lists the buildings of one property: the company id followed by the escaped property id.
    ''' </summary>
    Public Function getBuildingList(ByVal poPar As getBuildingListDTO) As List(Of getBuildingListResultDTO)

        Dim loEx As New R_Exception
        Dim loRtn As List(Of getBuildingListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        ' The resource object is created after the connection and before the Try. An exception
        ' from its constructor would leave the connection unreleased by this method's Finally.
        Dim loRes As New RSP_PM_GET_BUILDING_LISTResources.Resources_Dummy_Class()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_BUILDING_LIST 
                         '{0}'
                        ,'{1}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID))

            Try
                ' The result list is returned as mapped by SqlExecObjectQuery, in the row order
                ' the procedure delivers.
                loRtn = loDb.SqlExecObjectQuery(Of getBuildingListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn

    End Function

    ''' <summary>
    ''' Lists the floors of one building. It adds CBUILDING_ID as the third positional value after
    ''' the company and property ids used by getBuildingList.
    ''' </summary>
    Public Function getFloorList(ByVal poPar As getFloorListDTO) As List(Of getFloorListResultDTO)
        Dim loEx As New R_Exception
        Dim loRtn As List(Of getFloorListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        Dim loRes As New RSP_PM_GET_FLOOR_LISTResources.Resources_Dummy_Class()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_FLOOR_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getFloorListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Same ordering as the other lookups: release first, then raise, then return.
        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function

    ''' <summary>
    ''' The narrowest location lookup. It adds CFLOOR_ID as a fourth value to the property and
    ''' building filters of getFloorList.
    ''' </summary>
    Public Function getUnitList(ByVal poPar As getUnitListDTO) As List(Of getUnitListResultDTO)
        Dim loEx As New R_Exception
        Dim loRtn As List(Of getUnitListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        Dim loRes As New RSP_PM_GET_UNIT_LISTResources.Resources_Dummy_Class()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_UNIT_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CFLOOR_ID))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getUnitListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            ' Reported procedure errors are merged with any thrown one and raised together below.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function
    ''' <summary>
    ''' Registers an incoming package and, when a photo is attached, stores it and links it to the
    ''' new detail row, all inside one TransactionScope. The procedure answers with the generated
    ''' reference number as a single string. That number becomes storage key CKEY01, part of the
    ''' file name, and the row selector of the CSTORAGE_ID update.
    ''' </summary>
    Public Sub insertPackageIn(ByVal poPar As insertPackageInDTO)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        loCmd = loDb.GetCommand()
        Dim loRes As New RSP_PM_INSERT_PACKAGE_INResources.Resources_Dummy_Class()
        'Get Ref No and Process Ontop
        Dim loRtnRefNo As String = ""

        Try
            ' TransactionScopeOption.Required joins a transaction already ambient on the thread or
            ' starts a new one. The scope commits only if Complete runs before End Using, so
            ' leaving the Using through Exit Try or an exception disposes the scope uncommitted.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)
                R_ExternalException.R_SP_Init_Exception(loConn)

                Dim loStgSetUpParam As R_StorageCommon.R_AddParameter
                Dim loStgSetupDto As New StorageSetupDTO
                ' Starts as an empty result, so the StorageId check further down works even when
                ' no upload happens.
                Dim loResultStg As New R_StorageCommon.R_SaveResult

                ' Ten positional values: company id, property, building, unit, position name,
                ' building name, category, receiver, note and creator.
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
                        ,'{9}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CUNIT_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CBUILDING_NAME), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CRECEIVER_NAME), EscapeSqlValue(poPar.CNOTE), EscapeSqlValue(poPar.CCREATE_BY))

                Try
                    ' FirstOrDefault yields Nothing when the procedure returns no row. The &
                    ' concatenation and EscapeSqlValue below then treat the reference number as
                    ' empty.
                    loRtnRefNo = loDb.SqlExecObjectQuery(Of String)(lcQuery, loConn, False).FirstOrDefault()
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Stops before any upload when the insert or the procedure reported an error.
                ' Leaving through Exit Try also skips Complete.
                If loEx.Haserror Then Exit Try
                ' The photo is optional. Without OPHOTO, loResultStg keeps its empty StorageId and
                ' the update below writes an empty string into CSTORAGE_ID.
                If poPar.OPHOTO IsNot Nothing Then
                    Dim lcCompanyId As String = ""
                    ' Re-reads the same CCOMPANY_ID setting rather than using VAR_CCOMPANY_ID. The
                    ' two differ only if a caller has overwritten the public field.
                    lcCompanyId = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString()
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = '" & lcCompanyId & "' ")
                    ' Not inside an inner Try, so a failure here goes straight to the outer Catch.
                    ' Only the first setup row for the company is used; with no row, the upload is
                    ' skipped and CSTORAGE_ID ends up empty.
                    loStgSetupDto = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault()

                    If loStgSetupDto IsNot Nothing Then
                        ' The shared connection is closed while AddFile runs under the
                        ' R_StorageConnectionString name and is reopened after it. That way the
                        ' CSTORAGE_ID update can use it again.
                        loConn.Close()

                        Dim leStorageType As R_StorageCommon.R_EStorageType
                        Dim leStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                        ' CSTORAGE_TYPE "0" selects database storage and "1" cloud storage. Any
                        ' other value leaves both enums at their default values, and the upload
                        ' still runs with them.
                        If loStgSetupDto.CSTORAGE_TYPE = "0" Then 'database
                            leStorageType = R_StorageCommon.R_EStorageType.Database
                        ElseIf loStgSetupDto.CSTORAGE_TYPE = "1" Then 'cloud storage
                            leStorageType = R_StorageCommon.R_EStorageType.Cloud
                            ' The provider is matched after lowercasing and trimming, so " Azure "
                            ' and "AZURE" both select AzureDrive. A Nothing provider throws from
                            ' ToLower, and an unknown one throws the message below. Either way the
                            ' outer Catch records the error and the scope ends uncommitted.
                            If loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("azure") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                            ElseIf loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("google") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                            Else
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        ' UserId is CCREATE_BY, the same user passed to the insert procedure. The
                        ' provider field is used only when the storage type is Cloud; otherwise it
                        ' stays at its default.
                        loStgSetUpParam = New R_StorageCommon.R_AddParameter With {
                            .UserId = poPar.CCREATE_BY,
                            .StorageType = leStorageType,
                            .ProviderCloudStorage = leStorageProvider
                        }
                        ' The business key ties the file to the detail row: data type
                        ' PMT_PACKAGE_IN_DT, CKEY01 the new reference number, CKEY02 the request's
                        ' position name. The eight unused keys are set to empty strings rather
                        ' than left unset.
                        With loStgSetUpParam.BusinessKeyParameter
                            .CCOMPANY_ID = VAR_CCOMPANY_ID
                            .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                            .CKEY01 = loRtnRefNo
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
                        loStgSetUpParam.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                        ' The name is building, unit and reference number joined by underscores.
                        ' Building B1, unit 0501 and reference PI001 give B1_0501_PI001. The
                        ' extension is fixed at JPG whatever bytes OPHOTO holds.
                        loStgSetUpParam.FileName = poPar.CBUILDING_ID & "_" & poPar.CUNIT_ID & "_" & loRtnRefNo
                        loStgSetUpParam.FileExtension = "JPG"
                        ' If AddFile throws, the connection stays closed. The outer Catch records
                        ' the error, and the Finally skips Close because the state is already
                        ' Closed.
                        loResultStg = R_Storage.R_StorageUtility.AddFile(loStgSetUpParam, "R_StorageConnectionString")
                        loConn.Open()
                    End If
                End If
                Dim lcStoredID = ""
                ' A blank StorageId, from a skipped upload or an empty reply, becomes an empty
                ' string, and that is what the update writes.
                If Not (String.IsNullOrWhiteSpace(loResultStg.StorageId)) Then
                    lcStoredID = loResultStg.StorageId
                Else
                    lcStoredID = ""
                End If

                ' Initialised again before the second statement on this connection, whether or not
                ' the connection was closed and reopened for the upload.
                R_BackEnd.R_ExternalException.R_SP_Init_Exception(loConn)

                ' Finds the row by the returned reference number plus the request's position name,
                ' the same pair used as CKEY01 and CKEY02.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_IN_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'", lcStoredID, EscapeSqlValue(loRtnRefNo), EscapeSqlValue(poPar.CPOSITION_NAME))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                ' A failed update keeps Complete from running, so the scope ends uncommitted.
                If loEx.Haserror Then Exit Try
                loSc.Complete()
            End Using
        Catch ex As Exception
            ' Anything thrown inside the Using, including the provider check, arrives here after
            ' the scope has been disposed.
            loEx.Add(ex)

        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Raised only after both the scope and the connection are gone. The caller receives a
        ' single R_Exception holding every collected error.
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Moves an existing incoming package forward through RSP_PM_PROCEED_PACKAGE_IN and can attach
    ''' a photo. Unlike insertPackageIn, the procedure returns both a reference number and a
    ''' position name, and those returned values, not the request's, key the upload and the
    ''' CSTORAGE_ID update.
    ''' </summary>
    Public Sub proceedPackageIn(ByVal poPar As proceedPackageInDTO)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        loCmd = loDb.GetCommand()
        Dim loRes As New RSP_PM_PROCEED_PACKAGE_INResources.Resources_Dummy_Class()
        'Get Ref No and Process Ontop
        Dim loRtnRefNo As New RefNoandPosNameDTO

        Try
            ' This method has no Haserror checks. Errors are only collected, so Complete at the
            ' end runs even after a failed procedure call, and the collected errors are raised
            ' after the scope has ended.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)
                R_ExternalException.R_SP_Init_Exception(loConn)

                Dim loStgSetUpParam As R_StorageCommon.R_AddParameter
                Dim loStgSetupDto As New StorageSetupDTO
                Dim loResultStg As New R_StorageCommon.R_SaveResult

                ' Eight positional values. CREFERENCE_NO names the package being proceeded, CNOTE
                ' travels with it, and CUPDATE_BY is the acting user.
                lcQuery = String.Format("EXECUTE RSP_PM_PROCEED_PACKAGE_IN
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CREFERENCE_NO), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CUNIT_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CNOTE), EscapeSqlValue(poPar.CUPDATE_BY))

                Try
                    ' If the call throws, loRtnRefNo keeps its initial empty DTO and the later
                    ' steps run with empty keys. If the procedure returns no row, loRtnRefNo
                    ' becomes Nothing, the property reads below throw, the outer Catch records the
                    ' error and the scope ends uncommitted.
                    loRtnRefNo = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault()
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Checked even when the procedure has already reported an error, so a photo can
                ' still be uploaded in that case.
                If poPar.OPHOTO IsNot Nothing Then
                    Dim lcCompanyId As String = ""
                    ' Same configuration read and setup lookup as in insertPackageIn; the storage
                    ' target is chosen per company.
                    lcCompanyId = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString()
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = '" & lcCompanyId & "' ")
                    loStgSetupDto = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault()

                    If loStgSetupDto IsNot Nothing Then
                        ' Closed for the duration of AddFile and reopened afterwards, so the
                        ' follow-up update runs on the same connection.
                        loConn.Close()

                        Dim leStorageType As R_StorageCommon.R_EStorageType
                        Dim leStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                        ' Same mapping as in insertPackageIn: "0" is database storage, "1" is
                        ' cloud storage with an azure or google provider.
                        If loStgSetupDto.CSTORAGE_TYPE = "0" Then 'database
                            leStorageType = R_StorageCommon.R_EStorageType.Database
                        ElseIf loStgSetupDto.CSTORAGE_TYPE = "1" Then 'cloud storage
                            leStorageType = R_StorageCommon.R_EStorageType.Cloud
                            If loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("azure") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                            ElseIf loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("google") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                            Else
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        ' UserId comes from CUPDATE_BY, the same user given to the procedure.
                        loStgSetUpParam = New R_StorageCommon.R_AddParameter With {
                            .UserId = poPar.CUPDATE_BY,
                            .StorageType = leStorageType,
                            .ProviderCloudStorage = leStorageProvider
                        }
                        With loStgSetUpParam.BusinessKeyParameter
                            .CCOMPANY_ID = VAR_CCOMPANY_ID
                            .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                            ' The keys come from the procedure's reply rather than from poPar, so
                            ' the file is keyed to whatever reference number and position name the
                            ' procedure reports.
                            .CKEY01 = loRtnRefNo.CREFERENCE_NO
                            .CKEY02 = loRtnRefNo.CPOSITION_NAME
                            .CKEY03 = ""
                            .CKEY04 = ""
                            .CKEY05 = ""
                            .CKEY06 = ""
                            .CKEY07 = ""
                            .CKEY08 = ""
                            .CKEY09 = ""
                            .CKEY10 = ""
                        End With
                        loStgSetUpParam.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                        ' The file name mixes request values (building, unit) with the returned
                        ' reference number.
                        loStgSetUpParam.FileName = poPar.CBUILDING_ID & "_" & poPar.CUNIT_ID & "_" & loRtnRefNo.CREFERENCE_NO
                        loStgSetUpParam.FileExtension = "JPG"
                        loResultStg = R_Storage.R_StorageUtility.AddFile(loStgSetUpParam, "R_StorageConnectionString")
                        loConn.Open()
                    End If
                End If
                Dim lcStoredID = ""
                If Not (String.IsNullOrWhiteSpace(loResultStg.StorageId)) Then
                    lcStoredID = loResultStg.StorageId
                Else
                    lcStoredID = ""
                End If

                R_BackEnd.R_ExternalException.R_SP_Init_Exception(loConn)
                ' Updates the row selected by the returned pair, the same pair used as the storage
                ' keys.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_IN_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'", lcStoredID, EscapeSqlValue(loRtnRefNo.CREFERENCE_NO), EscapeSqlValue(loRtnRefNo.CPOSITION_NAME))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                ' Reached whatever loEx holds, since no Haserror check comes before it.
                loSc.Complete()
            End Using
        Catch ex As Exception
            loEx.Add(ex)

        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Cancels an incoming package through RSP_PM_CANCEL_PACKAGE_IN inside a TransactionScope.
    ''' There is no photo step, and SqlExecNonQuery reads no reply.
    ''' </summary>
    Public Sub cancelPackageIn(ByVal poPar As cancelPackageInDTO)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        loCmd = loDb.GetCommand()
        Dim loRes As New RSP_PM_CANCEL_PACKAGE_INResources.Resources_Dummy_Class()

        Try
            Using loSc As New TransactionScope(TransactionScopeOption.Required)
                R_ExternalException.R_SP_Init_Exception(loConn)

                ' Seven positional values ending with the acting user. Unlike cancelPackageOut, no
                ' note is sent.
                lcQuery = String.Format("EXECUTE RSP_PM_CANCEL_PACKAGE_IN
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CREFERENCE_NO), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CUNIT_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CUPDATE_BY))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                ' Collected but not checked. Complete follows unconditionally, and any errors are
                ' raised only after End Using.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

                loSc.Complete()
            End Using
        Catch ex As Exception
            loEx.Add(ex)

        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Lists incoming packages by building, position name, category and a date range.
    ''' CPACKAGE_DATE_FROM and CPACKAGE_DATE_TO are strings passed as quoted text, so their format
    ''' is whatever the procedure accepts.
    ''' </summary>
    Public Function getPriorityPackageInList(ByVal poPar As getPriorityPackageInListDTO) As List(Of getPriorityPackageInListResultDTO)

        Dim loEx As New R_Exception
        Dim loRtn As List(Of getPriorityPackageInListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        Dim loRes As New RSP_PM_GET_PRRTY_PKG_IN_LISTResources.Resources_Dummy_Class()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_IN_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CPACKAGE_DATE_FROM), EscapeSqlValue(poPar.CPACKAGE_DATE_TO))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getPriorityPackageInListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            ' Errors reported by the procedure are merged here and raised before the list is
            ' returned.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function

    ''' <summary>
    ''' Assembles one incoming package's detail from four result sets of
    ''' RSP_PM_GET_PACKAGE_IN_DETAIL: header, central, tower and tenant. Each section is reduced to
    ''' its first row.
    ''' </summary>
    Public Function getPackageInDetail(ByVal poPar As getPackageInDetailDTO) As getPackageInDetailResultDTO
        Dim loConn As Common.DbConnection
        Dim lcQuery As String
        Dim loEx As New R_Exception
        Dim loRtn As New getPackageInDetailResultDTO
        Dim loDs As DataSet
        Dim loDb As New R_Db()

        ' Created up front so that every section is non-Nothing even when loDs stays Nothing
        ' because the query threw.
        Dim loHeaderRtn As New getPackageInHeaderDetailData
        Dim loCenterRtn As New getPackageInCentralDetailData
        Dim loTowerRtn As New getPackageInTowerDetailData
        Dim loTenantRtn As New getPackageInTenantDetailData

        Dim loRes As New RSP_PM_GET_PACKAGE_IN_DETAILResources.Resources_Dummy_Class()

        Try
            ' Obtained inside the Try, so a connection failure is recorded in loEx instead of
            ' escaping directly.
            loConn = loDb.GetConnection()

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_PM_GET_PACKAGE_IN_DETAIL 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CREFERENCE_NO))

            Try
                ' SqlExecMultiResult names the procedure's result sets table1 to table4 in the
                ' order they come back. The mapping below depends on that order.
                loDs = loDb.SqlExecMultiResult(lcQuery, loConn, False, 600, "table1", "table2", "table3", "table4")
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            If loDs IsNot Nothing Then
                ' Sets map by position: table1 header, table2 central, table3 tower, table4
                ' tenant. getPackageOutDetail swaps the second and third, so the two methods are
                ' not interchangeable.
                loHeaderRtn = R_Utility.R_ConvertTo(Of getPackageInHeaderDetailData)(loDs.Tables("table1")).FirstOrDefault
                loCenterRtn = R_Utility.R_ConvertTo(Of getPackageInCentralDetailData)(loDs.Tables("table2")).FirstOrDefault
                loTowerRtn = R_Utility.R_ConvertTo(Of getPackageInTowerDetailData)(loDs.Tables("table3")).FirstOrDefault
                loTenantRtn = R_Utility.R_ConvertTo(Of getPackageInTenantDetailData)(loDs.Tables("table4")).FirstOrDefault

            End If

            ' A set with no rows gives Nothing from FirstOrDefault, and IIf substitutes an empty
            ' object, so callers never receive a Nothing section. IIf evaluates both branches, so
            ' a fresh object is built even when it goes unused.
            loRtn.getPackageHeaderDetail = IIf(loHeaderRtn Is Nothing, New getPackageInHeaderDetailData, loHeaderRtn)
            loRtn.getPackageCentralDetail = IIf(loCenterRtn Is Nothing, New getPackageInCentralDetailData, loCenterRtn)
            loRtn.getPackageTowerDetail = IIf(loTowerRtn Is Nothing, New getPackageInTowerDetailData, loTowerRtn)
            loRtn.getPackageTenantDetail = IIf(loTenantRtn Is Nothing, New getPackageInTenantDetailData, loTenantRtn)

            ' Procedure-reported errors are added after mapping. If any exist,
            ' ThrowExceptionIfErrors discards the mapped result by throwing.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
        Return loRtn


    End Function
    ''' <summary>
    ''' Edits an incoming package. When a photo comes with the edit, it either replaces the file
    ''' already linked to the row or stores a new one. The resulting storage id is then passed into
    ''' RSP_PM_MODIFY_PACKAGE_IN itself instead of through a separate UPDATE.
    ''' </summary>
    Public Sub modifyPackageIn(ByVal poPar As modifyPackageInDTO)

        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        loCmd = loDb.GetCommand()
        Dim loRes As New RSP_PM_MODIFY_PACKAGE_INResources.Resources_Dummy_Class()

        Try
            ' No R_SP_Init_Exception precedes the storage-id lookup. The only init in this method
            ' comes just before the modify procedure.
            Using loSc As New TransactionScope(TransactionScopeOption.Required)

                Dim loStgSetUpParam As R_StorageCommon.R_AddParameter
                Dim loStgSetupDto As New StorageSetupDTO
                Dim loResultStg As New R_StorageCommon.R_SaveResult

                Dim lcStgId As String = ""

                ' Reads the storage id currently linked to the detail row, located by the
                ' request's reference number and position name.
                lcQuery = String.Format("Select CSTORAGE_ID from PMT_PACKAGE_IN_DT " &
                                                               " where CREFERENCE_NO = '" & EscapeSqlValue(poPar.CREFERENCE_NO) & "' " &
                                                               " AND CPOSITION_NAME = '" & EscapeSqlValue(poPar.CPOSITION_NAME) & "' ")

                ' Not in an inner Try, so a failure here goes straight to the outer Catch and the
                ' modify procedure never runs. No row, or a Nothing column, leaves lcStgId blank
                ' and sends control to the add-new branch.
                lcStgId = loDb.SqlExecObjectQuery(Of String)(lcQuery, loConn, False).FirstOrDefault()

                ' With an existing link, a photo replaces the file through UpdateFile under the
                ' same StorageId. Without a photo, storage is not touched and the existing id is
                ' kept.
                If Not (String.IsNullOrWhiteSpace(lcStgId)) Then
                    If poPar.OPHOTO IsNot Nothing Then
                        ' Closed around UpdateFile and reopened afterwards, just as the other
                        ' writers do around AddFile.
                        loConn.Close()
                        loResultStg = R_Storage.R_StorageUtility.UpdateFile(New R_StorageCommon.R_UpdateParameter() With {
                                                           .StorageId = lcStgId,
                                                           .UploadData = poPar.OPHOTO,
                                                           .UserId = poPar.CUPDATE_BY
                                                       }, "R_StorageConnectionString")
                        loConn.Open()
                    End If
                Else
                    ' With no existing link, a photo is stored as a new file. This follows the
                    ' setup lookup and key layout of insertPackageIn, but uses the request's own
                    ' reference number and position name as keys.
                    If poPar.OPHOTO IsNot Nothing Then
                        ' Uses VAR_CCOMPANY_ID, where the other writers re-read the configuration
                        ' setting.
                        lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = '" & VAR_CCOMPANY_ID & "' ")
                        loStgSetupDto = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault()

                        If loStgSetupDto IsNot Nothing Then
                            loConn.Close()
                            Dim leStorageType As R_StorageCommon.R_EStorageType
                            Dim leStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                            If loStgSetupDto.CSTORAGE_TYPE = "0" Then 'database
                                leStorageType = R_StorageCommon.R_EStorageType.Database
                            ElseIf loStgSetupDto.CSTORAGE_TYPE = "1" Then 'cloud storage
                                leStorageType = R_StorageCommon.R_EStorageType.Cloud
                                If loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("azure") Then
                                    leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                                ElseIf loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("google") Then
                                    leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                                Else
                                    ' Thrown from inside the Using, so the scope is disposed
                                    ' uncommitted and the connection is left closed for the
                                    ' Finally.
                                    Throw New Exception("Storage Provider is empty")
                                End If
                            End If

                            loStgSetUpParam = New R_StorageCommon.R_AddParameter With {
                                .UserId = poPar.CUPDATE_BY,
                                .StorageType = leStorageType,
                                .ProviderCloudStorage = leStorageProvider
                            }
                            With loStgSetUpParam.BusinessKeyParameter
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                                .CKEY01 = poPar.CREFERENCE_NO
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
                            loStgSetUpParam.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' This branch names the file after poPar.CREFERENCE_NO, because the
                            ' row already exists and no procedure reply is involved yet.
                            loStgSetUpParam.FileName = poPar.CBUILDING_ID & "_" & poPar.CUNIT_ID & "_" & poPar.CREFERENCE_NO
                            loStgSetUpParam.FileExtension = "JPG"
                            loResultStg = R_Storage.R_StorageUtility.AddFile(loStgSetUpParam, "R_StorageConnectionString")
                            loConn.Open()
                        End If
                    End If
                End If

                Dim lcStoredID = ""
                ' A non-blank id returned by UpdateFile or AddFile wins; otherwise the id already
                ' on the row is kept. Example: the row holds S1 and no photo is sent, so S1 is
                ' passed on. If the row holds nothing and no photo is sent, an empty string is
                ' passed.
                If Not (String.IsNullOrWhiteSpace(loResultStg.StorageId)) Then
                    lcStoredID = loResultStg.StorageId
                Else
                    lcStoredID = lcStgId
                End If

                ' This init covers the modify procedure only; the earlier SELECT and storage calls
                ' come before it.
                R_BackEnd.R_ExternalException.R_SP_Init_Exception(loConn)

                ' Twelve positional values. The eleventh is the resolved storage id and the
                ' twelfth the updating user.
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
                        ,'{11}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CREFERENCE_NO), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CUNIT_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CBUILDING_NAME), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CRECEIVER_NAME), EscapeSqlValue(poPar.CNOTE), lcStoredID, EscapeSqlValue(poPar.CUPDATE_BY))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                ' Collected after the modify call, but Complete still follows without a check.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


                ' Runs whatever loEx holds, as in the other writers that have no Haserror check.
                loSc.Complete()
            End Using

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If

        End Try

        loEx.ThrowExceptionIfErrors()

    End Sub
    ''' <summary>
    ''' Completes an incoming package through RSP_PM_CMPLT_FROM_CTR_PKG_IN. It then follows the
    ''' photo and CSTORAGE_ID steps of proceedPackageIn, keyed by the reference number and position
    ''' name the procedure returns.
    ''' </summary>
    Public Sub completeFromCentralPackageIn(ByVal poPar As completeFromCentralPackageInDTO)

        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        loCmd = loDb.GetCommand()
        Dim loRes As New RSP_PM_CMPLT_FROM_CTR_PKG_INResources.Resources_Dummy_Class()
        'Get Ref No and Process Ontop
        Dim loRtnRefNo As New RefNoandPosNameDTO


        Try
            Using loSc As New TransactionScope(TransactionScopeOption.Required)
                R_ExternalException.R_SP_Init_Exception(loConn)

                Dim loStgSetUpParam As R_StorageCommon.R_AddParameter
                Dim loStgSetupDto As New StorageSetupDTO
                Dim loResultStg As New R_StorageCommon.R_SaveResult

                ' Same eight-value layout as proceedPackageIn, differing only in the procedure
                ' name.
                lcQuery = String.Format("EXECUTE RSP_PM_CMPLT_FROM_CTR_PKG_IN
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CREFERENCE_NO), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CUNIT_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CNOTE), EscapeSqlValue(poPar.CUPDATE_BY))

                Try
                    ' If this call throws, loRtnRefNo keeps its initial empty DTO, so the update
                    ' below runs with empty keys rather than failing.
                    loRtnRefNo = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault()
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Checked after the procedure regardless of the errors collected, so a photo is
                ' uploaded even after a reported failure.
                If poPar.OPHOTO IsNot Nothing Then
                    Dim lcCompanyId As String = ""
                    lcCompanyId = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString()
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = '" & lcCompanyId & "' ")
                    loStgSetupDto = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault()

                    If loStgSetupDto IsNot Nothing Then
                        loConn.Close()

                        Dim leStorageType As R_StorageCommon.R_EStorageType
                        Dim leStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                        If loStgSetupDto.CSTORAGE_TYPE = "0" Then 'database
                            leStorageType = R_StorageCommon.R_EStorageType.Database
                        ElseIf loStgSetupDto.CSTORAGE_TYPE = "1" Then 'cloud storage
                            leStorageType = R_StorageCommon.R_EStorageType.Cloud
                            If loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("azure") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                            ElseIf loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("google") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                            Else
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        loStgSetUpParam = New R_StorageCommon.R_AddParameter With {
                            .UserId = poPar.CUPDATE_BY,
                            .StorageType = leStorageType,
                            .ProviderCloudStorage = leStorageProvider
                        }
                        With loStgSetUpParam.BusinessKeyParameter
                            .CCOMPANY_ID = VAR_CCOMPANY_ID
                            .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                            .CKEY01 = loRtnRefNo.CREFERENCE_NO
                            .CKEY02 = loRtnRefNo.CPOSITION_NAME
                            .CKEY03 = ""
                            .CKEY04 = ""
                            .CKEY05 = ""
                            .CKEY06 = ""
                            .CKEY07 = ""
                            .CKEY08 = ""
                            .CKEY09 = ""
                            .CKEY10 = ""
                        End With
                        loStgSetUpParam.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                        loStgSetUpParam.FileName = poPar.CBUILDING_ID & "_" & poPar.CUNIT_ID & "_" & loRtnRefNo.CREFERENCE_NO
                        loStgSetUpParam.FileExtension = "JPG"
                        ' The upload happens while the connection is closed. If it throws, the
                        ' connection is still closed when the Finally runs.
                        loResultStg = R_Storage.R_StorageUtility.AddFile(loStgSetUpParam, "R_StorageConnectionString")
                        loConn.Open()
                    End If
                End If
                Dim lcStoredID = ""
                If Not (String.IsNullOrWhiteSpace(loResultStg.StorageId)) Then
                    lcStoredID = loResultStg.StorageId
                Else
                    lcStoredID = ""
                End If

                R_BackEnd.R_ExternalException.R_SP_Init_Exception(loConn)
                ' The CSTORAGE_ID update targets the row named by the procedure's reply.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_IN_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'", lcStoredID, EscapeSqlValue(loRtnRefNo.CREFERENCE_NO), EscapeSqlValue(loRtnRefNo.CPOSITION_NAME))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                ' Commits without checking loEx; errors are raised only after the Using ends.
                loSc.Complete()
            End Using
        Catch ex As Exception
            loEx.Add(ex)

        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Same flow as completeFromCentralPackageIn but runs RSP_PM_CMPLT_FROM_TWR_PKG_IN. It takes
    ''' completeFromCentralPackageInDTO and creates the central procedure's resource class, so
    ''' changes to that DTO affect both methods.
    ''' </summary>
    Public Sub completeFromTowerPackageIn(ByVal poPar As completeFromCentralPackageInDTO)

        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        loCmd = loDb.GetCommand()
        Dim loRes As New RSP_PM_CMPLT_FROM_CTR_PKG_INResources.Resources_Dummy_Class()
        'Get Ref No and Process Ontop
        Dim loRtnRefNo As New RefNoandPosNameDTO


        Try
            Using loSc As New TransactionScope(TransactionScopeOption.Required)
                R_ExternalException.R_SP_Init_Exception(loConn)

                Dim loStgSetUpParam As R_StorageCommon.R_AddParameter
                Dim loStgSetupDto As New StorageSetupDTO
                Dim loResultStg As New R_StorageCommon.R_SaveResult

                ' Only the procedure name differs from the central variant; the eight values are
                ' passed in the same order.
                lcQuery = String.Format("EXECUTE RSP_PM_CMPLT_FROM_TWR_PKG_IN
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CREFERENCE_NO), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CUNIT_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CNOTE), EscapeSqlValue(poPar.CUPDATE_BY))

                Try
                    ' The reply row, when present, supplies both storage keys and the row selector
                    ' of the update below.
                    loRtnRefNo = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault()
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                If poPar.OPHOTO IsNot Nothing Then
                    Dim lcCompanyId As String = ""
                    lcCompanyId = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString()
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = '" & lcCompanyId & "' ")
                    loStgSetupDto = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault()

                    ' With no setup row for the company, the upload is skipped and CSTORAGE_ID is
                    ' set to an empty string.
                    If loStgSetupDto IsNot Nothing Then
                        loConn.Close()

                        Dim leStorageType As R_StorageCommon.R_EStorageType
                        Dim leStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                        If loStgSetupDto.CSTORAGE_TYPE = "0" Then 'database
                            leStorageType = R_StorageCommon.R_EStorageType.Database
                        ElseIf loStgSetupDto.CSTORAGE_TYPE = "1" Then 'cloud storage
                            leStorageType = R_StorageCommon.R_EStorageType.Cloud
                            If loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("azure") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                            ElseIf loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("google") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                            Else
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        loStgSetUpParam = New R_StorageCommon.R_AddParameter With {
                            .UserId = poPar.CUPDATE_BY,
                            .StorageType = leStorageType,
                            .ProviderCloudStorage = leStorageProvider
                        }
                        With loStgSetUpParam.BusinessKeyParameter
                            .CCOMPANY_ID = VAR_CCOMPANY_ID
                            .CDATA_TYPE = "PMT_PACKAGE_IN_DT"
                            .CKEY01 = loRtnRefNo.CREFERENCE_NO
                            .CKEY02 = loRtnRefNo.CPOSITION_NAME
                            .CKEY03 = ""
                            .CKEY04 = ""
                            .CKEY05 = ""
                            .CKEY06 = ""
                            .CKEY07 = ""
                            .CKEY08 = ""
                            .CKEY09 = ""
                            .CKEY10 = ""
                        End With
                        loStgSetUpParam.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                        ' Building, unit and the returned reference number joined by underscores,
                        ' with a fixed JPG extension.
                        loStgSetUpParam.FileName = poPar.CBUILDING_ID & "_" & poPar.CUNIT_ID & "_" & loRtnRefNo.CREFERENCE_NO
                        loStgSetUpParam.FileExtension = "JPG"
                        loResultStg = R_Storage.R_StorageUtility.AddFile(loStgSetUpParam, "R_StorageConnectionString")
                        loConn.Open()
                    End If
                End If
                Dim lcStoredID = ""
                If Not (String.IsNullOrWhiteSpace(loResultStg.StorageId)) Then
                    lcStoredID = loResultStg.StorageId
                Else
                    lcStoredID = ""
                End If

                R_BackEnd.R_ExternalException.R_SP_Init_Exception(loConn)
                ' Matched by the returned reference number and position name, just like the
                ' storage keys above.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_IN_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'", lcStoredID, EscapeSqlValue(loRtnRefNo.CREFERENCE_NO), EscapeSqlValue(loRtnRefNo.CPOSITION_NAME))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                loSc.Complete()
            End Using
        Catch ex As Exception
            loEx.Add(ex)

        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Checks a unique code for a property and position through RSP_PM_VALIDATE_PACKAGE_IN and
    ''' returns the first row, or Nothing when there is none. An empty result is not an error here,
    ''' unlike in getValidateDetailPackageIn.
    ''' </summary>
    Public Function getValidatePackageIn(ByVal poPar As getValidatePackageInDTO) As getValidatePackageInResultDTO

        Dim loEx As New R_Exception
        Dim loRtn As New getValidatePackageInResultDTO
        ' Starts as an empty list, so the final FirstOrDefault always has a list to work on. The
        ' only path where the query never assigns it ends in ThrowExceptionIfErrors first.
        Dim loListRtn As New List(Of getValidatePackageInResultDTO)
        Dim loDb As R_Db
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        Dim loRes As New RSP_PM_VALIDATE_PACKAGE_INResources.Resources_Dummy_Class()

        Try

            loDb = New R_Db()
            ' Created inside the Try, so a connection failure is recorded in loEx and the Finally
            ' skips the Nothing connection.
            loConn = loDb.GetConnection()

            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_VALIDATE_PACKAGE_IN 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CUNIQUE_CODE), EscapeSqlValue(poPar.CPOSITION_NAME))

            Try
                loListRtn = loDb.SqlExecObjectQuery(Of getValidatePackageInResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        ' Only the first validation row is returned; further rows are dropped.
        Return loListRtn.FirstOrDefault()

    End Function
    ''' <summary>
    ''' Validates a unique code against one reference number and turns an empty result into error
    ''' PS001. A caller therefore gets either a row or an exception, never Nothing.
    ''' </summary>
    Public Function getValidateDetailPackageIn(ByVal poPar As getValidateDetailPackageInDTO) As getValidateDetailPackageInResultDTO

        Dim loEx As New R_Exception
        Dim loListRtn As New List(Of getValidateDetailPackageInResultDTO)
        Dim loDb As R_Db
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        Dim loRes As New RSP_PM_VALIDATE_DETAIL_PACKAGE_INResources.Resources_Dummy_Class()

        Try

            loDb = New R_Db()
            loConn = loDb.GetConnection()

            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_VALIDATE_DETAIL_PACKAGE_IN 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CUNIQUE_CODE), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CREFERENCE_NO))

            Try
                loListRtn = loDb.SqlExecObjectQuery(Of getValidateDetailPackageInResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            ' Guarded by Haserror, so a failed query, which leaves the list empty, reports only
            ' its own error instead of also adding PS001.
            If Not loEx.Haserror Then
                If loListRtn.Count = 0 Then
                    ' PS001 is resolved against this procedure's resource class, passed by type.
                    loEx.Add(R_Utility.R_GetError(GetType(RSP_PM_VALIDATE_DETAIL_PACKAGE_INResources.Resources_Dummy_Class), "PS001"))
                End If
            End If

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loListRtn.FirstOrDefault()

    End Function
    ''' <summary>
    ''' Like getPriorityPackageInList but without the position-name filter, run through
    ''' RSP_PM_GET_PRRTY_PKG_IN_CT_LIST. The six values are company, property, building, category,
    ''' date from and date to.
    ''' </summary>
    Public Function getPriorityPackageInCTList(ByVal poPar As getPriorityPackageInCTListDTO) As List(Of getPriorityPackageInCTListResultDTO)

        Dim loEx As New R_Exception
        Dim loRtn As List(Of getPriorityPackageInCTListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_IN_CT_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CPACKAGE_DATE_FROM), EscapeSqlValue(poPar.CPACKAGE_DATE_TO))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getPriorityPackageInCTListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function
    ''' <summary>
    ''' Same six-value filter as the CT list, run through RSP_PM_GET_PRRTY_PKG_IN_TW_LIST; only the
    ''' procedure and the result type differ.
    ''' </summary>
    Public Function getPriorityPackageInTWList(ByVal poPar As getPriorityPackageInTWListDTO) As List(Of getPriorityPackageInTWListResultDTO)

        Dim loEx As New R_Exception
        Dim loRtn As List(Of getPriorityPackageInTWListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_IN_TW_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CPACKAGE_DATE_FROM), EscapeSqlValue(poPar.CPACKAGE_DATE_TO))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getPriorityPackageInTWListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function
    ''' <summary>
    ''' Third variant of the same filter, run through RSP_PM_GET_PRRTY_PKG_IN_TN_LIST. The dates
    ''' travel as quoted strings, as in the sibling lists.
    ''' </summary>
    Public Function getPriorityPackageInTNList(ByVal poPar As getPriorityPackageInTNListDTO) As List(Of getPriorityPackageInTNListResultDTO)

        Dim loEx As New R_Exception
        Dim loRtn As List(Of getPriorityPackageInTNListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_IN_TN_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CPACKAGE_DATE_FROM), EscapeSqlValue(poPar.CPACKAGE_DATE_TO))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getPriorityPackageInTNListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function
    ''' <summary>
    ''' Registers an outgoing package with a sender name and no position name. The procedure returns
    ''' a reference number and a position name, which key the photo under PMT_PACKAGE_OUT_DT and
    ''' select the row for the CSTORAGE_ID update on PMT_PACKAGE_OUT_DT.
    ''' </summary>
    Public Sub insertPackageOut(ByVal poPar As insertPackageOutDTO)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        loCmd = loDb.GetCommand()
        Dim loRes As New RSP_PM_INSERT_PACKAGE_OUTResources.Resources_Dummy_Class()
        'Get Ref No and Process Ontop
        Dim loRtnRefNo As New RefNoandPosNameDTO

        Try
            Using loSc As New TransactionScope(TransactionScopeOption.Required)
                R_ExternalException.R_SP_Init_Exception(loConn)

                Dim loStgSetUpParam As R_StorageCommon.R_AddParameter
                Dim loStgSetupDto As New StorageSetupDTO
                Dim loResultStg As New R_StorageCommon.R_SaveResult

                ' Nine positional values. CPOSITION_NAME is not sent, only received back in the
                ' reply.
                lcQuery = String.Format("EXECUTE RSP_PM_INSERT_PACKAGE_OUT
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'
                        ,'{8}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CUNIT_ID), EscapeSqlValue(poPar.CBUILDING_NAME), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CSENDER_NAME), EscapeSqlValue(poPar.CNOTE), EscapeSqlValue(poPar.CCREATE_BY))

                Try
                    loRtnRefNo = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault()
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                ' No Haserror check follows, unlike in insertPackageIn, so the photo and update
                ' steps run even after the procedure reported an error.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                If poPar.OPHOTO IsNot Nothing Then
                    Dim lcCompanyId As String = ""
                    lcCompanyId = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString()
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = '" & lcCompanyId & "' ")
                    loStgSetupDto = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault()

                    If loStgSetupDto IsNot Nothing Then
                        loConn.Close()

                        Dim leStorageType As R_StorageCommon.R_EStorageType
                        Dim leStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                        If loStgSetupDto.CSTORAGE_TYPE = "0" Then 'database
                            leStorageType = R_StorageCommon.R_EStorageType.Database
                        ElseIf loStgSetupDto.CSTORAGE_TYPE = "1" Then 'cloud storage
                            leStorageType = R_StorageCommon.R_EStorageType.Cloud
                            If loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("azure") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                            ElseIf loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("google") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                            Else
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        loStgSetUpParam = New R_StorageCommon.R_AddParameter With {
                            .UserId = poPar.CCREATE_BY,
                            .StorageType = leStorageType,
                            .ProviderCloudStorage = leStorageProvider
                        }
                        With loStgSetUpParam.BusinessKeyParameter
                            .CCOMPANY_ID = VAR_CCOMPANY_ID
                            .CDATA_TYPE = "PMT_PACKAGE_OUT_DT"
                            ' Blank or whitespace-only reply values are replaced by empty strings;
                            ' a reply of "  " gives CKEY01 "". A Nothing reply row still throws on
                            ' the property access, and the outer Catch records it.
                            .CKEY01 = IIf(Not (String.IsNullOrWhiteSpace(loRtnRefNo.CREFERENCE_NO)), loRtnRefNo.CREFERENCE_NO, "")
                            .CKEY02 = IIf(Not (String.IsNullOrWhiteSpace(loRtnRefNo.CPOSITION_NAME)), loRtnRefNo.CPOSITION_NAME, "")
                            .CKEY03 = ""
                            .CKEY04 = ""
                            .CKEY05 = ""
                            .CKEY06 = ""
                            .CKEY07 = ""
                            .CKEY08 = ""
                            .CKEY09 = ""
                            .CKEY10 = ""
                        End With
                        loStgSetUpParam.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                        ' Joined with + on the Object that IIf returns. For building B1, unit 0501
                        ' and reference PO001 the name is B1_0501_PO001.
                        loStgSetUpParam.FileName = poPar.CBUILDING_ID + "_" + poPar.CUNIT_ID + "_" + IIf(Not (String.IsNullOrWhiteSpace(loRtnRefNo.CREFERENCE_NO)), loRtnRefNo.CREFERENCE_NO, "")
                        loStgSetUpParam.FileExtension = "JPG"
                        loResultStg = R_Storage.R_StorageUtility.AddFile(loStgSetUpParam, "R_StorageConnectionString")
                        loConn.Open()
                    End If
                End If
                Dim lcStoredID = ""
                If Not (String.IsNullOrWhiteSpace(loResultStg.StorageId)) Then
                    lcStoredID = loResultStg.StorageId
                Else
                    lcStoredID = ""
                End If

                R_BackEnd.R_ExternalException.R_SP_Init_Exception(loConn)

                ' Applies the same blank-to-empty rule as the storage keys before escaping, so
                ' keys and update selector always agree.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_OUT_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'", lcStoredID, EscapeSqlValue(IIf(Not (String.IsNullOrWhiteSpace(loRtnRefNo.CREFERENCE_NO)), loRtnRefNo.CREFERENCE_NO, "")), EscapeSqlValue(IIf(Not (String.IsNullOrWhiteSpace(loRtnRefNo.CPOSITION_NAME)), loRtnRefNo.CPOSITION_NAME, "")))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                loSc.Complete()
            End Using
        Catch ex As Exception
            loEx.Add(ex)

        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Outgoing counterpart of proceedPackageIn: the same eight-value layout and the same photo
    ''' steps, but keyed under PMT_PACKAGE_OUT_DT.
    ''' </summary>
    Public Sub proceedPackageOut(ByVal poPar As proceedPackageOutDTO)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        loCmd = loDb.GetCommand()
        Dim loRes As New RSP_PM_PROCEED_PACKAGE_OUTResources.Resources_Dummy_Class()
        'Get Ref No and Process Ontop
        Dim loRtnRefNo As New RefNoandPosNameDTO

        Try
            Using loSc As New TransactionScope(TransactionScopeOption.Required)
                R_ExternalException.R_SP_Init_Exception(loConn)

                Dim loStgSetUpParam As R_StorageCommon.R_AddParameter
                Dim loStgSetupDto As New StorageSetupDTO
                Dim loResultStg As New R_StorageCommon.R_SaveResult

                lcQuery = String.Format("EXECUTE RSP_PM_PROCEED_PACKAGE_OUT
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CREFERENCE_NO), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CUNIT_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CNOTE), EscapeSqlValue(poPar.CUPDATE_BY))

                Try
                    ' No blank check is applied to the reply here. A Nothing reference number
                    ' becomes an empty string in the file name and in the escaped update.
                    loRtnRefNo = loDb.SqlExecObjectQuery(Of RefNoandPosNameDTO)(lcQuery, loConn, False).FirstOrDefault()
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                If poPar.OPHOTO IsNot Nothing Then
                    Dim lcCompanyId As String = ""
                    lcCompanyId = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString()
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = '" & lcCompanyId & "' ")
                    loStgSetupDto = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault()

                    If loStgSetupDto IsNot Nothing Then
                        loConn.Close()

                        Dim leStorageType As R_StorageCommon.R_EStorageType
                        Dim leStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                        If loStgSetupDto.CSTORAGE_TYPE = "0" Then 'database
                            leStorageType = R_StorageCommon.R_EStorageType.Database
                        ElseIf loStgSetupDto.CSTORAGE_TYPE = "1" Then 'cloud storage
                            leStorageType = R_StorageCommon.R_EStorageType.Cloud
                            If loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("azure") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                            ElseIf loStgSetupDto.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("google") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                            Else
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        loStgSetUpParam = New R_StorageCommon.R_AddParameter With {
                            .UserId = poPar.CUPDATE_BY,
                            .StorageType = leStorageType,
                            .ProviderCloudStorage = leStorageProvider
                        }
                        With loStgSetUpParam.BusinessKeyParameter
                            .CCOMPANY_ID = VAR_CCOMPANY_ID
                            ' The data type marks the file as belonging to an outgoing detail row,
                            ' matching the table updated below.
                            .CDATA_TYPE = "PMT_PACKAGE_OUT_DT"
                            .CKEY01 = loRtnRefNo.CREFERENCE_NO
                            .CKEY02 = loRtnRefNo.CPOSITION_NAME
                            .CKEY03 = ""
                            .CKEY04 = ""
                            .CKEY05 = ""
                            .CKEY06 = ""
                            .CKEY07 = ""
                            .CKEY08 = ""
                            .CKEY09 = ""
                            .CKEY10 = ""
                        End With
                        loStgSetUpParam.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                        loStgSetUpParam.FileName = poPar.CBUILDING_ID & "_" & poPar.CUNIT_ID & "_" & loRtnRefNo.CREFERENCE_NO
                        loStgSetUpParam.FileExtension = "JPG"
                        loResultStg = R_Storage.R_StorageUtility.AddFile(loStgSetUpParam, "R_StorageConnectionString")
                        loConn.Open()
                    End If
                End If
                Dim lcStoredID = ""
                If Not (String.IsNullOrWhiteSpace(loResultStg.StorageId)) Then
                    lcStoredID = loResultStg.StorageId
                Else
                    lcStoredID = ""
                End If

                R_BackEnd.R_ExternalException.R_SP_Init_Exception(loConn)
                ' Selects the row by the reply's reference number and position name.
                lcQuery = String.Format("UPDATE PMT_PACKAGE_OUT_DT SET CSTORAGE_ID = '{0}' WHERE CREFERENCE_NO = '{1}' AND CPOSITION_NAME = '{2}'", lcStoredID, EscapeSqlValue(loRtnRefNo.CREFERENCE_NO), EscapeSqlValue(loRtnRefNo.CPOSITION_NAME))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                ' Commits even when loEx holds errors; these are raised after End Using.
                loSc.Complete()
            End Using
        Catch ex As Exception
            loEx.Add(ex)

        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Cancels an outgoing package. It differs from cancelPackageIn by sending CCANCEL_NOTE as the
    ''' seventh value, before the acting user.
    ''' </summary>
    Public Sub cancelPackageOut(ByVal poPar As cancelPackageOutDTO)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim loCmd As Common.DbCommand
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        loCmd = loDb.GetCommand()
        Dim loRes As New RSP_PM_CANCEL_PACKAGE_OUTResources.Resources_Dummy_Class()

        Try
            Using loSc As New TransactionScope(TransactionScopeOption.Required)
                R_ExternalException.R_SP_Init_Exception(loConn)

                lcQuery = String.Format("EXECUTE RSP_PM_CANCEL_PACKAGE_OUT
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'
                        ,'{7}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CREFERENCE_NO), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CUNIT_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CCANCEL_NOTE), EscapeSqlValue(poPar.CUPDATE_BY))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

                ' Commits regardless of the errors collected just above; they surface only after
                ' the Using ends.
                loSc.Complete()
            End Using
        Catch ex As Exception
            loEx.Add(ex)

        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Outgoing counterpart of getPriorityPackageInList, with the same seven-value layout including
    ''' position name.
    ''' </summary>
    Public Function getPriorityPackageOutList(ByVal poPar As getPriorityPackageOutListDTO) As List(Of getPriorityPackageOutListResultDTO)

        Dim loEx As New R_Exception
        Dim loRtn As List(Of getPriorityPackageOutListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()
        Dim loRes As New RSP_PM_GET_PRRTY_PKG_OUT_LISTResources.Resources_Dummy_Class()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_OUT_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CPOSITION_NAME), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CPACKAGE_DATE_FROM), EscapeSqlValue(poPar.CPACKAGE_DATE_TO))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getPriorityPackageOutListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function
    ''' <summary>
    ''' Builds one outgoing package's detail from four result sets: header, tower, central and
    ''' expedition, each reduced to its first row.
    ''' </summary>
    Public Function getPackageOutDetail(ByVal poPar As getPackageOutDetailDTO) As getPackageOutDetailResultDTO
        Dim loConn As Common.DbConnection
        Dim lcQuery As String
        Dim loEx As New R_Exception
        Dim loRtn As New getPackageOutDetailResultDTO
        Dim loDs As DataSet
        Dim loDb As New R_Db()

        Dim loHeaderRtn As New getPackageOutHeaderDetailData
        Dim loCenterRtn As New getPackageOutCentralDetailData
        Dim loTowerRtn As New getPackageOutTowerDetailData
        Dim loExpeditionRtn As New getPackageOutExpeditionDetailData

        Dim loRes As New RSP_PM_GET_PACKAGE_OUT_DETAILResources.Resources_Dummy_Class()

        Try
            loConn = loDb.GetConnection()

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_PM_GET_PACKAGE_OUT_DETAIL 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CREFERENCE_NO))

            Try
                ' The result sets are again named table1 to table4 in arrival order.
                loDs = loDb.SqlExecMultiResult(lcQuery, loConn, False, 600, "table1", "table2", "table3", "table4")
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            If loDs IsNot Nothing Then
                ' The set order differs from getPackageInDetail: table2 is the tower section,
                ' table3 the central one, and table4 holds expedition data instead of tenant data.
                loHeaderRtn = R_Utility.R_ConvertTo(Of getPackageOutHeaderDetailData)(loDs.Tables("table1")).FirstOrDefault
                loTowerRtn = R_Utility.R_ConvertTo(Of getPackageOutTowerDetailData)(loDs.Tables("table2")).FirstOrDefault
                loCenterRtn = R_Utility.R_ConvertTo(Of getPackageOutCentralDetailData)(loDs.Tables("table3")).FirstOrDefault
                loExpeditionRtn = R_Utility.R_ConvertTo(Of getPackageOutExpeditionDetailData)(loDs.Tables("table4")).FirstOrDefault

            End If

            ' Each missing section becomes a fresh object, so callers can read its fields without
            ' checking for Nothing.
            loRtn.getPackageHeaderDetail = IIf(loHeaderRtn Is Nothing, New getPackageOutHeaderDetailData, loHeaderRtn)
            loRtn.getPackageTowerDetail = IIf(loTowerRtn Is Nothing, New getPackageOutTowerDetailData, loTowerRtn)
            loRtn.getPackageCentralDetail = IIf(loCenterRtn Is Nothing, New getPackageOutCentralDetailData, loCenterRtn)
            loRtn.getPackageExpeditionDetail = IIf(loExpeditionRtn Is Nothing, New getPackageOutExpeditionDetailData, loExpeditionRtn)

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
        Return loRtn


    End Function
    ''' <summary>
    ''' Outgoing CT list through RSP_PM_GET_PRRTY_PKG_OUT_CT_LIST, with the same six-value filter
    ''' and no position name.
    ''' </summary>
    Public Function getPriorityPackageOutCTList(ByVal poPar As getPriorityPackageOutCTListDTO) As List(Of getPriorityPackageOutCTListResultDTO)

        Dim loEx As New R_Exception
        Dim loRtn As List(Of getPriorityPackageOutCTListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_OUT_CT_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CPACKAGE_DATE_FROM), EscapeSqlValue(poPar.CPACKAGE_DATE_TO))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getPriorityPackageOutCTListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function
    ''' <summary>
    ''' Outgoing EX list through RSP_PM_GET_PRRTY_PKG_OUT_EX_LIST. Filters and error handling match
    ''' the CT and TW lists.
    ''' </summary>
    Public Function getPriorityPackageOutEXList(ByVal poPar As getPriorityPackageOutEXListDTO) As List(Of getPriorityPackageOutEXListResultDTO)

        Dim loEx As New R_Exception
        Dim loRtn As List(Of getPriorityPackageOutEXListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_OUT_EX_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CPACKAGE_DATE_FROM), EscapeSqlValue(poPar.CPACKAGE_DATE_TO))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getPriorityPackageOutEXListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function
    ''' <summary>
    ''' Outgoing TW list through RSP_PM_GET_PRRTY_PKG_OUT_TW_LIST; only the procedure and result
    ''' type differ from its siblings.
    ''' </summary>
    Public Function getPriorityPackageOutTWList(ByVal poPar As getPriorityPackageOutTWListDTO) As List(Of getPriorityPackageOutTWListResultDTO)

        Dim loEx As New R_Exception
        Dim loRtn As List(Of getPriorityPackageOutTWListResultDTO)
        Dim loDb As New R_Db()
        Dim loConn As Common.DbConnection
        Dim lcQuery As String

        loConn = loDb.GetConnection()

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            'Validate and Execute Query
            lcQuery = String.Format("EXECUTE RSP_PM_GET_PRRTY_PKG_OUT_TW_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID, EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBUILDING_ID), EscapeSqlValue(poPar.CPACKAGE_CATEGORY), EscapeSqlValue(poPar.CPACKAGE_DATE_FROM), EscapeSqlValue(poPar.CPACKAGE_DATE_TO))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of getPriorityPackageOutTWListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> Data.ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn
    End Function
    ''' <summary>
    ''' Holds the single reply row of the proceed, complete and outgoing insert procedures. Its two
    ''' values key both the storage upload and the CSTORAGE_ID update. It is nested, so outside code
    ''' names it PackageManagementCLS.RefNoandPosNameDTO.
    ''' </summary>
    Public Class RefNoandPosNameDTO
        Public Property CREFERENCE_NO As String
        Public Property CPOSITION_NAME As String
    End Class
End Class
