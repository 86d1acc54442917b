Imports R_Common
Imports R_BackEnd
Imports Newtonsoft.Json
Imports System.Data.Common
Imports System.Configuration
Imports System.Transactions
Imports Microsoft.VisualBasic
Imports System.Net.Http

''' <summary>
''' Serves an ordering module for vendors, products and tenant orders by turning each call into one
''' or more stored-procedure executions on an R_Db connection, and mapping the result rows onto DTO
''' lists or single objects. Every method follows one shape: open a connection, build EXECUTE text
''' with values escaped by SqlText and the company id from configuration, run it, collect failures
''' in an R_Exception, release the connection in Finally, then call ThrowExceptionIfErrors. Product
''' and order writes that call several procedures run inside a TransactionScope, and most of them
''' commit only when no error was collected. Product and delivery photos go through
''' R_StorageUtility, and the storage id it returns is written back to the product or order row.
''' insertOrder adds each product's quantity on order, cancelOrder rolls the reference's quantities
''' back, and deliverOrder commits them.
''' </summary>
Public Class OrderingSystemCLS
    ''' <summary>
    ''' Company id read from the CCOMPANY_ID app setting once per instance and passed as the first
    ''' argument of most procedure calls. ToString is called on the setting, so a missing key makes
    ''' construction of the instance fail rather than send an empty company id.
    ''' </summary>
    Public VAR_CCOMPANY_ID As String = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString()

    ''' <summary>
    ''' Returns the vendors of a property filtered by CFILTER, one DTO per row of the vendor list
    ''' procedure. On failure loResult stays unassigned, and the error is raised by
    ''' ThrowExceptionIfErrors instead of being returned.
    ''' </summary>
    Function getVendorList(poPar As getVendorListDTO) As List(Of getVendorListResultDTO)

        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db = New R_Db()
        Dim loConn As DbConnection = loDb.GetConnection("")
        Dim loResult As List(Of getVendorListResultDTO)
        Dim lcQuery As String

        Try

            ' Each value sits inside single quotes in the text, so SqlText doubles any embedded
            ' quote: a filter of it's is sent as 'it''s' and stays one literal.
            lcQuery = String.Format("EXECUTE RSP_OS_GET_VENDOR_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CFILTER)
            )

            ' This overload receives only the query text, so loConn opened above is not handed to
            ' the query; Finally still closes and disposes loConn.
            loResult = loDb.SqlExecObjectQuery(Of getVendorListResultDTO)(lcQuery)

            ' USE_LOG is read again on every call, so logging follows the configuration at call
            ' time. Only the exact string 1 turns it on, and the query is logged only after it ran
            ' without throwing.
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            ' Errors are collected rather than rethrown, so the Finally block releases the
            ' connection first and ThrowExceptionIfErrors reports everything afterwards.
            loEx.Add(ex)
        Finally
            ' Close is attempted only when the connection is not already closed, then Dispose runs
            ' and the local is cleared. This release block ends every method in the class.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Raises the collected errors, if there are any. When nothing was collected, execution
        ' goes on to the return.
        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Looks up one vendor of a property and returns the first row of the detail procedure.
    ''' FirstOrDefault replaces the pre-built empty DTO, so the result is Nothing when the procedure
    ''' returns no row.
    ''' </summary>
    Function getVendorDetail(poPar As getVendorDetailDTO) As getVendorDetailResultDTO

        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim lcQuery As String
        Dim loResult As getVendorDetailResultDTO = New getVendorDetailResultDTO()

        Try

            loDb = New R_Db()
            ' GetConnection is called inside Try, so a failure to connect is collected like any
            ' other error. loConn is then still Nothing, and the Finally null check skips the
            ' release.
            loConn = loDb.GetConnection("")

            lcQuery = String.Format("EXECUTE RSP_OS_GET_VENDOR_DETAIL 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID))

            ' Unlike getVendorList, this call runs on the connection opened above.
            loResult = loDb.SqlExecObjectQuery(Of getVendorDetailResultDTO)(lcQuery, loConn, False).FirstOrDefault()

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Lists the users attached to one vendor of a property, keyed by company, property and vendor
    ''' id. Failure handling matches getVendorList, including the query overload that does not
    ''' receive loConn.
    ''' </summary>
    Function getVendorUserList(poPar As getVendorUserListDTO) As List(Of getVendorUserListResultDTO)

        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db = New R_Db()
        Dim loConn As DbConnection = loDb.GetConnection("")
        Dim loResult As List(Of getVendorUserListResultDTO)
        Dim lcQuery As String

        Try

            lcQuery = String.Format("EXECUTE RSP_OS_GET_VENDOR_USER_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID)
            )

            loResult = loDb.SqlExecObjectQuery(Of getVendorUserListResultDTO)(lcQuery)

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Fetches one vendor user identified by property, vendor and user id, returning Nothing when
    ''' no row matches.
    ''' </summary>
    Function getVendorUserDetail(poPar As getVendorUserDetailDTO) As getVendorUserDetailResultDTO

        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim lcQuery As String
        Dim loResult As getVendorUserDetailResultDTO = New getVendorUserDetailResultDTO()

        Dim R As New RSP_OS_GET_VENDOR_USER_DETAILResources.Resources_Dummy_Class

        Try

            loDb = New R_Db()
            loConn = loDb.GetConnection("")

            ' Prepares the connection for errors reported by the procedure. R_SP_Get_Exception on
            ' the same connection after the call collects what was reported, so the two calls
            ' bracket the EXECUTE and must share one connection.
            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_OS_GET_VENDOR_USER_DETAIL
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID),
                                 SqlText(poPar.CUSER_ID))

            ' The inner Try keeps a query failure from skipping R_SP_Get_Exception, so both the
            ' driver exception and any error reported by the procedure end up in loEx.
            Try
                loResult = loDb.SqlExecObjectQuery(Of getVendorUserDetailResultDTO)(lcQuery, loConn, False).FirstOrDefault()

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Checks a user's credentials for a property by hashing the supplied password and passing the
    ''' hash to the login procedure. The full result list is kept and reduced to its first row only
    ''' at the return, after any errors have been raised; the result is Nothing when the procedure
    ''' yields no row.
    ''' </summary>
    Function OsUserLogin(poPar As OsUserLoginDTO) As OsUserLoginResultDTO

        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim lcQuery As String
        Dim loResult As OsUserLoginResultDTO = New OsUserLoginResultDTO()
        Dim loRtn As List(Of OsUserLoginResultDTO) = New List(Of OsUserLoginResultDTO)()
        Dim lcPassword As String = ""

        Dim R As New RSP_OS_USER_LOGINResources.Resources_Dummy_Class

        Try

            loDb = New R_Db()
            loConn = loDb.GetConnection("")

            ' Password and user id are both lowercased before hashing, so case is ignored in both:
            ' Secret with User1 and secret with USER1 give the same hash. CUSER_ID must not be
            ' Nothing when a password is given. A blank or whitespace-only password sends an empty
            ' string instead of a hash.
            If Not String.IsNullOrWhiteSpace(poPar.CPASSWORD) Then
                lcPassword = R_Utility.HashPassword(poPar.CPASSWORD.ToLower(), poPar.CUSER_ID.ToLower())
            Else
                lcPassword = ""
            End If


            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_OS_USER_LOGIN
                        '{0}'
                        ,'{1}'
                        ,'{2}'", SqlText(poPar.CPROPERTY_ID), SqlText(poPar.CUSER_ID), SqlText(lcPassword))

            lcQuery = String.Format("EXECUTE RSP_OS_USER_LOGIN '{0}' ,'{1}','{2}'", SqlText(poPar.CPROPERTY_ID), SqlText(poPar.CUSER_ID), SqlText(lcPassword))

            Try
                loRtn = loDb.SqlExecObjectQuery(Of OsUserLoginResultDTO)(lcQuery, loConn, False)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                ' The log line rebuilds the query with the password argument replaced by ***, so
                ' the hash is never written to the debug log.
                Logger.Log.Debug(String.Format("EXECUTE RSP_OS_USER_LOGIN '{0}' ,'{1}','{2}'", SqlText(poPar.CPROPERTY_ID), SqlText(poPar.CUSER_ID), "***"))
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loRtn.FirstOrDefault()
    End Function

    ''' <summary>
    ''' Asks the availability procedure about a single vendor id. The company id is not passed here,
    ''' and no procedure-error bracket is set up, so only exceptions raised by the query call are
    ''' collected.
    ''' </summary>
    Function OsValidateVendorAvailability(poPar As OsValidateVendorAvailabilityDTO) As OsValidateVendorAvailabilityResultDTO

        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim lcQuery As String
        Dim loResult As OsValidateVendorAvailabilityResultDTO = New OsValidateVendorAvailabilityResultDTO()

        Try

            loDb = New R_Db()
            loConn = loDb.GetConnection("")

            lcQuery = String.Format("EXECUTE RSP_OS_VALIDATE_VENDOR_AVAILABILITY '{0}'", SqlText(poPar.CVENDOR_ID))

            ' FirstOrDefault yields Nothing when the procedure returns no row, replacing the empty
            ' DTO created at declaration.
            loResult = loDb.SqlExecObjectQuery(Of OsValidateVendorAvailabilityResultDTO)(lcQuery, loConn, False).FirstOrDefault()

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Returns one page of a vendor's products. IROW and IPAGE are formatted by their own ToString
    ''' rather than SqlText and are placed inside quotes, so they reach the procedure as quoted
    ''' text. If the query fails, the pre-built empty list stays in place, but
    ''' ThrowExceptionIfErrors raises before it is returned.
    ''' </summary>
    Function getProductList(poPar As getProductListDTO) As List(Of getProductListResultDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db = New R_Db()
        Dim loConn As DbConnection = loDb.GetConnection("")
        Dim lcQuery As String
        Dim loResult As List(Of getProductListResultDTO) = New List(Of getProductListResultDTO)

        Dim R As New RSP_OS_GET_PRODUCT_LISTResources.Resources_Dummy_Class

        Try

            ' The error bracket is set on loConn, while the query below runs through the overload
            ' that takes only the text.
            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_OS_GET_PRODUCT_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID),
                                 poPar.IROW,
                                 poPar.IPAGE)


            Try
                loResult = loDb.SqlExecObjectQuery(Of getProductListResultDTO)(lcQuery)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Lists the products of a vendor that the available-products procedure returns for the
    ''' property, with no paging arguments.
    ''' </summary>
    Function getAvailableProductList(poPar As getAvailableProductListDTO) As List(Of getAvailableProductListResultDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db = New R_Db()
        Dim loConn As DbConnection = loDb.GetConnection("")
        Dim lcQuery As String
        Dim loResult As List(Of getAvailableProductListResultDTO)

        Try

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_OS_GET_AVAILABLE_PRODUCT_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID))


            Try
                loResult = loDb.SqlExecObjectQuery(Of getAvailableProductListResultDTO)(lcQuery)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Reads one product row, then attaches the photo bytes from storage when the row carries a
    ''' storage id. The database read and the procedure-error check finish before the storage read
    ''' starts.
    ''' </summary>
    Function getProductDetail(poPar As getProductDetailDTO) As getProductDetailResultDTO

        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim lcQuery As String
        Dim loResult As getProductDetailResultDTO = New getProductDetailResultDTO()

        Dim R As New RSP_OS_GET_PRODUCT_DETAILResources.Resources_Dummy_Class

        Try

            loDb = New R_Db()
            loConn = loDb.GetConnection("")

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_OS_GET_PRODUCT_DETAIL 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID),
                                 SqlText(poPar.CPRODUCT_ID))

            Try
                ' On success with no row, FirstOrDefault sets loResult to Nothing. If the query
                ' throws, loResult keeps the empty DTO created at declaration.
                loResult = loDb.SqlExecObjectQuery(Of getProductDetailResultDTO)(lcQuery, loConn, False).FirstOrDefault()

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            ' The connection is closed before the storage read, which uses its own
            ' R_StorageConnectionString. Finally then sees the closed state, skips Close and only
            ' disposes.
            loConn.Close()


            ' The photo is fetched only when a row came back and its CSTORAGE_ID is not blank.
            ' Otherwise OPHOTO keeps whatever the procedure row mapped into it.
            If loResult IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(loResult.CSTORAGE_ID) Then
                    Dim loStorage As R_StorageCommon.R_ReadResult

                    loStorage = R_Storage.R_StorageUtility.ReadFile(New R_StorageCommon.R_ReadParameter With {
                        .StorageId = loResult.CSTORAGE_ID
                    }, "R_StorageConnectionString")

                    ' A Nothing read result leaves OPHOTO unchanged rather than failing the whole
                    ' call.
                    If loStorage IsNot Nothing Then
                        loResult.OPHOTO = loStorage.Data
                    End If

                End If
            End If


            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Deletes one product identified by company, property, vendor and product id, passing
    ''' CUPDATE_BY as the acting user. Nothing is returned, and any driver or procedure error is
    ''' raised after the connection is released.
    ''' </summary>
    Sub deleteProduct(poPar As deleteProductDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db = New R_Db()
        Dim loConn As DbConnection = loDb.GetConnection("")
        Dim lcQuery As String

        Try

            R_ExternalException.R_SP_Init_Exception(loConn)


            lcQuery = String.Format("EXECUTE RSP_OS_DELETE_PRODUCT
                      '{0}','{1}','{2}','{3}','{4}'",
                                    VAR_CCOMPANY_ID,
                                    SqlText(poPar.CPROPERTY_ID),
                                    SqlText(poPar.CVENDOR_ID),
                                    SqlText(poPar.CPRODUCT_ID),
                                    SqlText(poPar.CUPDATE_BY))


            Try
                loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Creates a product and, when a photo is given, stores the photo and records its storage id on
    ''' the new product. The steps run in order inside a TransactionScope: insert the product and
    ''' read back its id, look up the company's storage setup, add the file under a business key
    ''' built from property, vendor and that id, then call the storage update procedure. The scope
    ''' is committed only if no error was collected.
    ''' </summary>
    Sub insertProduct(poPar As insertProductDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim loParam As DbParameter
        Dim lcQuery As String
        Dim loProductDetail As getProductDetailDTO
        Dim loQueryResult As List(Of getProductDetailDTO)
        Dim lcProductID As String = ""

        ' Connection and command are created before the Try, so a failure here is not collected in
        ' loEx and goes straight to the caller.
        loDb = New R_Db()
        loConn = loDb.GetConnection("")
        loCmd = loDb.GetCommand("", 0)
        Try
            Using lotransactionscope As New Transactions.TransactionScope(TransactionScopeOption.Required)
                Dim oStorageSetupDTO As StorageSetupDTO = New StorageSetupDTO()
                Dim oSaveStorageResult As R_StorageCommon.R_SaveResult = New R_StorageCommon.R_SaveResult()

                R_ExternalException.R_SP_Init_Exception(loConn)


                ' Price and discount are sent as typed @Price and @Diskon parameters, while the
                ' other values are inlined as text; the fixed '' and NULL positions fill procedure
                ' arguments that this method never sets. LACTIVE goes through Boolean.ToString, so
                ' True is sent as 'True'. IPRODUCT_QUANTITY is inlined without quotes, so it must
                ' format as a number.
                lcQuery = String.Format("EXEC RSP_OS_INSERT_PRODUCT '{0}','{1}' ,'{2}','{3}',{4},'{5}' ,@Price,@Diskon,'{6}','',NULL,'{7}','{8}' ",
                                          VAR_CCOMPANY_ID,
                                          SqlText(poPar.CPROPERTY_ID),
                                          SqlText(poPar.CVENDOR_ID),
                                          SqlText(poPar.CPRODUCT_NAME),
                                          poPar.IPRODUCT_QUANTITY,
                                          SqlText(poPar.CPRODUCT_MEASUREMENT),
                                          poPar.LACTIVE.ToString(),
                                          SqlText(poPar.CCREATE_BY),
                                          SqlText(poPar.CUPDATE_BY))
                ' Logged before execution, so the text appears even when the insert then fails.
                ' The parameter values are not part of the logged text.
                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' The command text is assigned before the parameters are attached. Both parameters
                ' are typed Decimal, so the amounts reach the procedure without any string
                ' formatting.
                loCmd.CommandText = lcQuery
                loParam = loDb.GetParameter("")
                loParam.ParameterName = "@Price"
                loParam.DbType = DbType.Decimal
                loParam.Value = poPar.NPRODUCT_PRICE
                loCmd.Parameters.Add(loParam)

                loCmd.CommandText = lcQuery
                loParam = loDb.GetParameter("")
                loParam.ParameterName = "@Diskon"
                loParam.DbType = DbType.Decimal
                loParam.Value = poPar.NPRODUCT_DISCOUNT
                loCmd.Parameters.Add(loParam)

                Try
                    ' The insert procedure's first result row is read as the new product, and its
                    ' CPRODUCT_ID becomes lcProductID, which names the stored file and keys the
                    ' storage update. If no row comes back, loProductDetail is Nothing, reading
                    ' its id throws, and that error is collected here.
                    loQueryResult = R_Utility.R_ConvertTo(Of getProductDetailDTO)(loDb.SqlExecQuery(loConn, loCmd, False))
                    loProductDetail = loQueryResult.FirstOrDefault()
                    lcProductID = loProductDetail.CPRODUCT_ID
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Stops before any storage work when the insert failed. Exit Try leaves the Using
                ' block without calling Complete, so the scope is disposed uncommitted; Finally
                ' still releases the connection.
                If loEx.Haserror Then Exit Try

                ' Without a photo, the storage block is skipped and oSaveStorageResult stays the
                ' freshly constructed result, whose StorageId is tested below.
                If Not poPar.OPHOTO Is Nothing Then
                    Dim lcCompanyIDStorage As String = ""
                    Dim leStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                    Dim leStorageType As R_StorageCommon.R_EStorageType

                    lcCompanyIDStorage = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString()

                    ' The company id comes from the same CCOMPANY_ID setting that fills
                    ' VAR_CCOMPANY_ID. The first setup row decides where the photo goes; when the
                    ' company has no setup row, nothing is stored and the connection stays open.
                    lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = '" & lcCompanyIDStorage & "' ")
                    oStorageSetupDTO = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault()

                    If oStorageSetupDTO IsNot Nothing Then
                        ' The connection is closed while the storage utility works through its own
                        ' connection string, and it is reopened after AddFile so the storage
                        ' update procedure below can run on it.
                        loConn.Close()

                        ' Storage type 0 selects database storage and 1 selects cloud storage. For
                        ' cloud, the provider id is trimmed and lowercased, so ' Azure ' matches
                        ' azure; any other provider throws, and the outer Catch collects the
                        ' error. A type other than 0 or 1 leaves both enum locals at their
                        ' defaults.
                        If oStorageSetupDTO.CSTORAGE_TYPE = "0" Then
                            leStorageType = R_StorageCommon.R_EStorageType.Database
                        ElseIf oStorageSetupDTO.CSTORAGE_TYPE = "1" Then
                            leStorageType = R_StorageCommon.R_EStorageType.Cloud

                            If oStorageSetupDTO.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                            ElseIf oStorageSetupDTO.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                            Else
                                Throw New Exception("Storage Provider is empty")
                            End If
                        End If

                        Dim loAdd As R_StorageCommon.R_AddParameter

                        loAdd = New R_StorageCommon.R_AddParameter With {
                                       .UserId = poPar.CUPDATE_BY,
                                       .StorageType = leStorageType,
                                       .ProviderCloudStorage = leStorageProvider
                              }

                        ' The business key ties the stored file to this product: key 1 is the
                        ' property, key 2 the vendor and key 3 the id returned by the insert. The
                        ' remaining keys are blank.
                        With loAdd.BusinessKeyParameter
                            .CCOMPANY_ID = System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString()
                            .CDATA_TYPE = "OSM_PRODUCT"
                            .CKEY01 = poPar.CPROPERTY_ID
                            .CKEY02 = poPar.CVENDOR_ID
                            .CKEY03 = lcProductID
                            .CKEY04 = ""
                            .CKEY05 = ""
                            .CKEY06 = ""
                            .CKEY07 = ""
                            .CKEY08 = ""
                            .CKEY09 = ""
                            .CKEY10 = ""
                        End With

                        loAdd.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                        ' The file name joins the vendor id and the new product id with an
                        ' underscore. For example, vendor V01 and product P001 give V01_P001,
                        ' saved with the extension JPG.
                        loAdd.FileName = poPar.CVENDOR_ID + "_" + lcProductID
                        loAdd.FileExtension = "JPG"

                        oSaveStorageResult = R_Storage.R_StorageUtility.AddFile(loAdd, "R_StorageConnectionString")
                        loConn.Open()
                    End If

                End If

                Dim lcStorageId As String

                lcStorageId = ""

                ' A StorageId that is Nothing or whitespace, as when no photo was stored, is sent
                ' as an empty string, so the update procedure runs for every insert.
                If Not String.IsNullOrWhiteSpace(oSaveStorageResult.StorageId) Then
                    lcStorageId = oSaveStorageResult.StorageId
                Else
                    lcStorageId = ""
                End If


                '-> Update Storage
                R_ExternalException.R_SP_Init_Exception(loConn)

                ' Records the storage id on the product row and passes the product name and
                ' updating user again. This runs even when no photo was given.
                lcQuery = String.Format("EXEC RSP_OS_UPDATE_STORAGE_PRODUCT '{0}','{1}','{2}','{3}','{4}','{5}','{6}'",
                                        System.Configuration.ConfigurationManager.AppSettings("CCOMPANY_ID").ToString,
                                        SqlText(poPar.CPROPERTY_ID),
                                        SqlText(poPar.CVENDOR_ID),
                                        SqlText(lcProductID),
                                        SqlText(poPar.CPRODUCT_NAME),
                                        SqlText(lcStorageId),
                                        SqlText(poPar.CUPDATE_BY))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try


                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


                ' Complete is reached only when the product insert, the storage steps and the
                ' storage update all collected no error.
                If loEx.Haserror Then Exit Try
                lotransactionscope.Complete()
            End Using

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Updates a product and keeps its photo in line with the request: a stored photo is replaced
    ''' when a new one is sent and deleted when none is sent, and a first photo is added according
    ''' to the storage setup. The resulting storage id is passed to the update procedure together
    ''' with the price and discount parameters, all inside one TransactionScope.
    ''' </summary>
    Sub updateProduct(poPar As updateProductDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim loParam As DbParameter
        Dim lcQuery As String
        Dim lcStorageData, lcStorageDataCheck As String

        loDb = New R_Db()
        loConn = loDb.GetConnection("")
        loCmd = loDb.GetCommand("", 0)
        lcStorageData = ""

        Dim R As New RSP_OS_UPDATE_PRODUCTResources.Resources_Dummy_Class

        Try
            Using lotransactionscope As New Transactions.TransactionScope(TransactionScopeOption.Required)
                Dim oStorageSetupDTO As StorageSetupDTO = New StorageSetupDTO()
                Dim oSaveStorageResult As R_StorageCommon.R_SaveResult = New R_StorageCommon.R_SaveResult()

                ' Reads the product's current storage id straight from the product table.
                ' FirstOrDefault gives Nothing when the product row is missing, and that case is
                ' handled like a product without a photo.
                lcQuery = String.Format("Select CSTORAGE_ID from OsM_PRODUCT " &
                                        " where CCOMPANY_ID = '" & VAR_CCOMPANY_ID & "' " &
                                        " AND CPROPERTY_ID = '" & SqlText(poPar.CPROPERTY_ID) & "' " &
                                        " AND CVENDOR_ID = '" & SqlText(poPar.CVENDOR_ID) & "' " &
                                        " AND CPRODUCT_ID = '" & SqlText(poPar.CPRODUCT_ID) & "' ")

                lcStorageData = loDb.SqlExecObjectQuery(Of String)(lcQuery, loConn, False).FirstOrDefault()

                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Four cases follow: stored photo with a new photo updates the file, stored photo
                ' without one deletes it, no stored photo with a new one adds a file, and neither
                ' leaves storage untouched.
                If Not String.IsNullOrWhiteSpace(lcStorageData) Then
                    If Not poPar.OPHOTO Is Nothing Then
                        ' The connection is closed around each storage call and reopened
                        ' afterwards. An UpdateFile result supplies the storage id that is later
                        ' sent to the procedure.
                        loConn.Close()

                        '-> Update
                        oSaveStorageResult = R_Storage.R_StorageUtility.UpdateFile(New R_StorageCommon.R_UpdateParameter With {
                        .StorageId = lcStorageData,
                        .UploadData = poPar.OPHOTO,
                        .UserId = poPar.CUPDATE_BY
                         }, "R_StorageConnectionString")

                        loConn.Open()
                    Else
                        '-> Delete
                        loConn.Close()
                        ' After DeleteFile, oSaveStorageResult is not reassigned, so the storage
                        ' id sent to the update procedure comes from the freshly constructed
                        ' result.
                        R_Storage.R_StorageUtility.DeleteFile(New R_StorageCommon.R_DeleteParameter With {
                        .StorageId = lcStorageData,
                        .UserId = poPar.CUPDATE_BY
                         }, "R_StorageConnectionString")
                        loConn.Open()
                    End If

                Else
                    If Not poPar.OPHOTO Is Nothing Then
                        Dim leStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                        Dim leStorageType As R_StorageCommon.R_EStorageType

                        ' The storage setup is consulted only when a first photo is added; an
                        ' existing photo stays where it already is.
                        lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = '" & VAR_CCOMPANY_ID & "' ")
                        oStorageSetupDTO = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault()

                        ' Without a setup row for the company, no file is added and the connection
                        ' stays open for the update procedure.
                        If oStorageSetupDTO IsNot Nothing Then
                            loConn.Close()

                            If oStorageSetupDTO.CSTORAGE_TYPE = "0" Then
                                leStorageType = R_StorageCommon.R_EStorageType.Database
                            ElseIf oStorageSetupDTO.CSTORAGE_TYPE = "1" Then
                                leStorageType = R_StorageCommon.R_EStorageType.Cloud

                                If oStorageSetupDTO.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                    leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                                ElseIf oStorageSetupDTO.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                    leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                                Else
                                    Throw New Exception("Storage Provider is empty")
                                End If
                            End If

                            ' Built as in insertProduct, except that key 3 is the existing product
                            ' id from the request.
                            Dim loAdd As New R_StorageCommon.R_AddParameter
                            loAdd.UserId = poPar.CUPDATE_BY
                            loAdd.StorageType = leStorageType
                            loAdd.ProviderCloudStorage = leStorageProvider
                            With loAdd.BusinessKeyParameter
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                .CDATA_TYPE = "OSM_PRODUCT"
                                .CKEY01 = poPar.CPROPERTY_ID
                                .CKEY02 = poPar.CVENDOR_ID
                                .CKEY03 = poPar.CPRODUCT_ID
                                .CKEY04 = ""
                                .CKEY05 = ""
                                .CKEY06 = ""
                                .CKEY07 = ""
                                .CKEY08 = ""
                                .CKEY09 = ""
                                .CKEY10 = ""
                            End With

                            loAdd.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' A 14-digit yyyyMMddHHmmss timestamp is appended after the vendor and
                            ' product ids, so each added file gets a new name. insertProduct uses
                            ' only the vendor and product ids.
                            loAdd.FileName = poPar.CVENDOR_ID + "_" + poPar.CPRODUCT_ID + "_" + Date.Now.ToString("yyyyMMddHHmmss") 'nama file ngikut produck id
                            loAdd.FileExtension = "JPG"

                            oSaveStorageResult = R_Storage.R_StorageUtility.AddFile(loAdd, "R_StorageConnectionString")
                            loConn.Open()
                        End If
                    End If

                End If

                lcStorageDataCheck = ""

                ' A storage id from an Update or Add result is passed on; when StorageId is
                ' Nothing or whitespace, an empty id is sent instead.
                If Not String.IsNullOrWhiteSpace(oSaveStorageResult.StorageId) Then
                    lcStorageDataCheck = oSaveStorageResult.StorageId
                Else
                    lcStorageDataCheck = ""
                End If

                R_ExternalException.R_SP_Init_Exception(loConn)

                ' The argument layout follows insertProduct, but the product id comes before the
                ' name, and the storage id takes the slot after LACTIVE that insertProduct fills
                ' with ''. LACTIVE is again sent as True or False text, and the quantity is
                ' inlined unquoted.
                lcQuery = String.Format("EXEC RSP_OS_UPDATE_PRODUCT '{0}','{1}' ,'{2}','{3}','{4}',{5},'{6}' ,@Price,@Diskon,'{7}','{8}',NULL,'{9}' ",
                                          VAR_CCOMPANY_ID,
                                          SqlText(poPar.CPROPERTY_ID),
                                          SqlText(poPar.CVENDOR_ID),
                                          SqlText(poPar.CPRODUCT_ID),
                                          SqlText(poPar.CPRODUCT_NAME),
                                          poPar.IPRODUCT_QUANTITY,
                                          SqlText(poPar.CPRODUCT_MEASUREMENT),
                                          poPar.LACTIVE.ToString(),
                                          SqlText(lcStorageDataCheck),
                                          SqlText(poPar.CUPDATE_BY))

                ' Clearing first means the command carries exactly the @Price and @Diskon
                ' parameters added below.
                loCmd.Parameters.Clear()

                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                loCmd.CommandText = lcQuery
                loParam = loDb.GetParameter("")
                loParam.ParameterName = "@Price"
                loParam.DbType = DbType.Decimal
                loParam.Value = poPar.NPRODUCT_PRICE
                loCmd.Parameters.Add(loParam)

                loCmd.CommandText = lcQuery
                loParam = loDb.GetParameter("")
                loParam.ParameterName = "@Diskon"
                loParam.DbType = DbType.Decimal
                loParam.Value = poPar.NPRODUCT_DISCOUNT
                loCmd.Parameters.Add(loParam)

                Try
                    loDb.SqlExecNonQuery(loConn, loCmd, False)

                Catch ex As Exception
                    loEx.Add(ex)
                End Try
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

                lotransactionscope.Complete()

            End Using

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try


        loEx.ThrowExceptionIfErrors()
    End Sub

    Sub updateProductProfitSharing(poPar As updateProductProfitSharingDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim loParam As DbParameter
        Dim lcQuery As String

        loDb = New R_Db()
        loConn = loDb.GetConnection("")
        loCmd = loDb.GetCommand("", 0)

        Dim R As New RSP_OS_UPDATE_PRODUCT_PROFIT_SHARINGResources.Resources_Dummy_Class

        Try

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXEC RSP_OS_UPDATE_PRODUCT_PROFIT_SHARING '{0}','{1}','{2}','{3}',@percent,@value", VAR_CCOMPANY_ID, SqlText(poPar.CPROPERTY_ID), SqlText(poPar.CVENDOR_ID), SqlText(poPar.CPRODUCT_ID))

            ' Clearing first means the command carries exactly the two named parameters added
            ' below.
            loCmd.Parameters.Clear()

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

            loCmd.CommandText = lcQuery
            loParam = loDb.GetParameter("")
            loParam.ParameterName = "@percent"
            loParam.DbType = DbType.Decimal
            loParam.Value = poPar.NPRODUCT_SHARING_PRECENTAGE
            loCmd.Parameters.Add(loParam)

            loCmd.CommandText = lcQuery
            loParam = loDb.GetParameter("")
            loParam.ParameterName = "@value"
            loParam.DbType = DbType.Decimal
            loParam.Value = poPar.NPRODUCT_SHARING_VALUE
            loCmd.Parameters.Add(loParam)

            Try
                loDb.SqlExecNonQuery(loConn, loCmd, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Lists a vendor's orders filtered by transaction status and a period range. CPERIOD_FROM and
    ''' CPERIOD_TO are passed as quoted text, so their format is whatever the procedure parses.
    ''' </summary>
    Function getVendorOrderList(poPar As getVendorOrderListDTO) As List(Of getVendorOrderListResultDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim lcQuery As String
        Dim loResult As List(Of getVendorOrderListResultDTO)

        loDb = New R_Db()
        loConn = loDb.GetConnection("")

        Dim R As New RSP_OS_GET_VENDOR_ORDER_LISTResources.Resources_Dummy_Class

        Try

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_OS_GET_VENDOR_ORDER_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID),
                                 SqlText(poPar.CTRANSACTION_STATUS),
                                 SqlText(poPar.CPERIOD_FROM),
                                 SqlText(poPar.CPERIOD_TO)
                                 )

            ' A failed query leaves loResult unassigned, but ThrowExceptionIfErrors raises before
            ' the return is reached.
            Try
                loResult = loDb.SqlExecObjectQuery(Of getVendorOrderListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try


            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()


        Return loResult
    End Function

    ''' <summary>
    ''' Lists a tenant's orders in a property for one transaction status, with the same
    ''' procedure-error bracket as the vendor order list.
    ''' </summary>
    Function getTenantOrderList(poPar As getTenantOrderListDTO) As List(Of getTenantOrderListResultDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim lcQuery As String
        Dim loResult As List(Of getTenantOrderListResultDTO)

        loDb = New R_Db()
        loConn = loDb.GetConnection("")

        Dim R As New RSP_OS_GET_TENANT_ORDER_LISTResources.Resources_Dummy_Class

        Try

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_OS_GET_TENANT_ORDER_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CTENANT_ID),
                                 SqlText(poPar.CTRANSACTION_STATUS))

            Try
                loResult = loDb.SqlExecObjectQuery(Of getTenantOrderListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try


            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()


        Return loResult
    End Function

    ''' <summary>
    ''' Marks one order, identified by property, vendor, tenant and reference number, as accepted,
    ''' with the vendor's expected delivery time and the acting user. It runs a single procedure and
    ''' opens no transaction scope.
    ''' </summary>
    Sub acceptOrder(poPar As acceptOrderDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcQuery As String

        loDb = New R_Db()
        loConn = loDb.GetConnection("")
        loCmd = loDb.GetCommand("", 0)

        Dim R As New RSP_OS_ACCEPT_ORDERResources.Resources_Dummy_Class

        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_OS_ACCEPT_ORDER
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,'{6}'", VAR_CCOMPANY_ID,
                     SqlText(poPar.CPROPERTY_ID),
                     SqlText(poPar.CVENDOR_ID),
                     SqlText(poPar.CTENANT_ID),
                     SqlText(poPar.CREFERENCE_NO),
                     SqlText(poPar.CVENDOR_EXPECTED_DELIVERY_FROM),
                     SqlText(poPar.CUPDATE_BY)
                     )

            Try
                ' No result is read; success is judged only by the absence of driver and procedure
                ' errors.
                loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Returns the delivery-time choices that the procedure gives for a vendor in a property.
    ''' </summary>
    Function getExpectedDeliveryTimeList(poPar As getExpectedDeliveryTimeListDTO) As List(Of getExpectedDeliveryTimeListResultDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim lcQuery As String
        Dim loResult As List(Of getExpectedDeliveryTimeListResultDTO)

        loDb = New R_Db()
        loConn = loDb.GetConnection("")

        Dim R As New RSP_OS_GET_EXPECTED_DELIVERY_TIME_LISTResources.Resources_Dummy_Class

        Try

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_OS_GET_EXPECTED_DELIVERY_TIME_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID)
                                 )

            Try
                loResult = loDb.SqlExecObjectQuery(Of getExpectedDeliveryTimeListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Assembles one order's full view from five procedures. The photo procedure runs first to find
    ''' a storage id and read the delivery photo bytes; then the header, product list, summary and
    ''' accessible-data procedures run as one batch whose four result sets fill the matching parts
    ''' of the result. Missing parts are replaced by empty objects, so a returned result has every
    ''' member set.
    ''' </summary>
    Function getOrderDetail(poPar As getOrderDetailDTO) As getOrderDetailResultDTO
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim lcQuery As String
        Dim loResult As New getOrderDetailResultDTO

        Dim loHeader As getOrderDetailHeaderData
        Dim loProduct As List(Of getOrderDetailProductListData)
        Dim loSummary As getOrderDetailHeaderSummaryData
        Dim loAccessible As getOrderDetailAccessibleData

        Dim loQueryResult As DataSet

        loDb = New R_Db()
        Dim loOrderPhoto As New storageAndPhotoOrderDTO

        Dim lobyte As Byte() = Nothing

        loHeader = New getOrderDetailHeaderData
        loProduct = New List(Of getOrderDetailProductListData)
        loSummary = New getOrderDetailHeaderSummaryData
        loAccessible = New getOrderDetailAccessibleData

        ' New String(3) declares an upper bound of 3, which gives four names. SqlExecMultiResult
        ' is given these names for the result tables in statement order, so table1 is the header
        ' and table4 the accessible data; adding or reordering a statement means changing this
        ' array and the mapping below.
        Dim tables = New String(3) {"table1", "table2", "table3", "table4"}

        Dim R As New RSP_OS_GET_ORDER_DETAIL_ACCESSIBLEResources.Resources_Dummy_Class,
            R1 As New RSP_OS_GET_ORDER_DETAIL_HEADERResources.Resources_Dummy_Class,
            R2 As New RSP_OS_GET_ORDER_DETAIL_PHOTOResources.Resources_Dummy_Class,
            R3 As New RSP_OS_GET_ORDER_DETAIL_PRODUCT_LISTResources.Resources_Dummy_Class,
            R4 As New RSP_OS_GET_ORDER_DETAIL_SUMMARYResources.Resources_Dummy_Class

        Try
            ' The connection is opened inside Try, so a connect failure is collected, and the
            ' Finally null check handles a connection that never opened.
            loConn = loDb.GetConnection("")

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXEC RSP_OS_GET_ORDER_DETAIL_PHOTO '{0}','{1}','{2}','{3}','{4}'", VAR_CCOMPANY_ID, SqlText(poPar.CPROPERTY_ID), SqlText(poPar.CVENDOR_ID), SqlText(poPar.CTENANT_ID), SqlText(poPar.CREFERENCE_NO))
            Try
                ' A failed photo lookup is collected but does not stop the batch. loOrderPhoto
                ' then keeps the empty DTO created at declaration, whose blank storage id skips
                ' the read.
                loOrderPhoto = loDb.SqlExecObjectQuery(Of storageAndPhotoOrderDTO)(lcQuery, loConn, False).FirstOrDefault()

            Catch ex As Exception
                loEx.Add(ex)
            End Try

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

            ' Photo bytes are read only when a photo row exists with a non-blank storage id;
            ' otherwise lobyte stays Nothing and the header gets no photo.
            If loOrderPhoto IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(loOrderPhoto.CSTORAGE_ID) Then

                    Dim loRead As R_StorageCommon.R_ReadResult

                    ' The read uses the storage connection string, while loConn stays open for the
                    ' batch that follows.
                    loRead = R_Storage.R_StorageUtility.ReadFile(New R_StorageCommon.R_ReadParameter With {.StorageId = loOrderPhoto.CSTORAGE_ID}, "R_StorageConnectionString")

                    If loRead IsNot Nothing Then
                        lobyte = loRead.Data
                    End If
                End If
            End If

            lcQuery = String.Format("EXECUTE RSP_OS_GET_ORDER_DETAIL_HEADER 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID),
                                 SqlText(poPar.CTENANT_ID),
                                 SqlText(poPar.CREFERENCE_NO)
                                 )
            ' vbCrLf separates the EXECUTE statements, so the four calls go as one batch and
            ' return their result sets in this order.
            lcQuery = lcQuery & vbCrLf
            lcQuery = lcQuery + String.Format("EXECUTE RSP_OS_GET_ORDER_DETAIL_PRODUCT_LIST 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID),
                                 SqlText(poPar.CTENANT_ID),
                                 SqlText(poPar.CREFERENCE_NO)
                                 )
            lcQuery = lcQuery & vbCrLf
            lcQuery = lcQuery + String.Format("EXECUTE RSP_OS_GET_ORDER_DETAIL_SUMMARY 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID),
                                 SqlText(poPar.CTENANT_ID),
                                 SqlText(poPar.CREFERENCE_NO)
                                 )
            lcQuery = lcQuery & vbCrLf
            lcQuery = lcQuery + String.Format("EXECUTE RSP_OS_GET_ORDER_DETAIL_ACCESSIBLE 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID,
                                 SqlText(poPar.CPROPERTY_ID),
                                 SqlText(poPar.CVENDOR_ID),
                                 SqlText(poPar.CTENANT_ID),
                                 SqlText(poPar.CREFERENCE_NO),
                                 SqlText(poPar.CUSER_TYPE)
                                 )
            lcQuery = lcQuery & vbCrLf

            Try
                ' 600 is passed as the timeout argument, and tables supplies the names for the
                ' returned result sets.
                loQueryResult = loDb.SqlExecMultiResult(lcQuery, loConn, False, 600, tables)
            Catch ex As Exception
                loEx.Add(ex)
            End Try

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

            ' When the batch failed, loQueryResult is Nothing and all four parts keep the empty
            ' objects created before the Try. Header, summary and accessible data take only their
            ' first row; the product list keeps every row.
            If loQueryResult IsNot Nothing Then
                loHeader = R_Utility.R_ConvertTo(Of getOrderDetailHeaderData)(loQueryResult.Tables("table1")).FirstOrDefault()
                loProduct = R_Utility.R_ConvertTo(Of getOrderDetailProductListData)(loQueryResult.Tables("table2"))
                loSummary = R_Utility.R_ConvertTo(Of getOrderDetailHeaderSummaryData)(loQueryResult.Tables("table3")).FirstOrDefault()
                loAccessible = R_Utility.R_ConvertTo(Of getOrderDetailAccessibleData)(loQueryResult.Tables("table4")).FirstOrDefault()
            End If
            '-> insert byte 
            If loHeader IsNot Nothing Then
                ' The photo bytes read before the batch are set on the header only after mapping,
                ' because mapping replaces the header object created earlier.
                loHeader.OPHOTO = lobyte
            End If

            ' IIf substitutes empty objects for missing rows. For example, an order without a
            ' summary row still returns a summary DTO holding default values.
            loResult.getOrderDetailHeader = IIf(loHeader Is Nothing, New getOrderDetailHeaderData(), loHeader)
            loResult.getOrderDetailProductList = IIf(loProduct Is Nothing, New List(Of getOrderDetailProductListData)(), loProduct)
            loResult.getOrderDetailSummary = IIf(loSummary Is Nothing, New getOrderDetailHeaderSummaryData(), loSummary)
            loResult.getOrderDetailAccessible = IIf(loAccessible Is Nothing, New getOrderDetailAccessibleData(), loAccessible)

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function


    ''' <summary>
    ''' Creates an order in one TransactionScope. Every requested product is first validated for its
    ''' ordered quantity, then the header is inserted and its number returned, then each product
    ''' gets a detail row and its quantity added on order. The first failure stops the flow, and the
    ''' scope completes only when loEx holds no error.
    ''' </summary>
    Sub insertOrder(poPar As insertOrderDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim loParam As DbParameter
        Dim lcQuery As String

        Dim lcHeaderNo As String
        Dim lbCheck As Boolean

        lcHeaderNo = ""
        lbCheck = True

        loDb = New R_Db()
        loConn = loDb.GetConnection("")
        loCmd = loDb.GetCommand("", 0)


        Dim R As New RSP_OS_ADD_PRODUCT_QUANTITY_ON_ORDERResources.Resources_Dummy_Class,
            R1 As New RSP_OS_INSERT_ORDER_DETAILResources.Resources_Dummy_Class,
            R2 As New RSP_OS_INSERT_ORDERResources.Resources_Dummy_Class,
            R3 As New RSP_OS_VALIDATE_PRODUCT_AVAILABILITYResources.Resources_Dummy_Class

        Try
            Using lotransactionscope As New Transactions.TransactionScope(TransactionScopeOption.Required)

                R_ExternalException.R_SP_Init_Exception(loConn)


                ' A Nothing or empty product list skips validation, and the header is then
                ' inserted with no detail rows.
                If poPar.OPRODUCT_LIST IsNot Nothing Then
                    If poPar.OPRODUCT_LIST.Count > 0 Then

                        For Each row In poPar.OPRODUCT_LIST
                            lcQuery = String.Format("EXEC RSP_OS_VALIDATE_PRODUCT_AVAILABILITY '{0}',{1}",
                                                    SqlText(row.CPRODUCT_ID),
                                                    row.IORDERING_PRODUCT_QUANTITY)

                            Try
                                ' The validation procedure's first column is read as a Boolean. No
                                ' row gives False through FirstOrDefault, and so does a query
                                ' exception, so either case stops the order.
                                lbCheck = loDb.SqlExecObjectQuery(Of Boolean)(lcQuery, loConn, False).FirstOrDefault()

                            Catch ex As Exception
                                loEx.Add(ex)
                                lbCheck = False
                            End Try

                            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                                Logger.Log.Debug(lcQuery)
                            End If


                            ' On a failed check, the error reported by the procedure is collected
                            ' first, then the thrown exception jumps to the outer Catch. This
                            ' skips the header insert, and the scope is never completed.
                            If Not lbCheck Then
                                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                                Throw New Exception("Cannot continue process")
                            End If

                        Next

                    End If

                End If

                lcQuery = String.Format("EXECUTE RSP_OS_INSERT_ORDER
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
                        ,'{10}'", VAR_CCOMPANY_ID,
                     SqlText(poPar.CPROPERTY_ID),
                     SqlText(poPar.CVENDOR_ID),
                     SqlText(poPar.CTENANT_ID),
                     SqlText(poPar.CBUILDING_ID),
                     SqlText(poPar.CUNIT_ID),
                     SqlText(poPar.CTENANT_NAME),
                     SqlText(poPar.CBUILDING_NAME),
                     SqlText(poPar.CPAYMENT_METHOD),
                     SqlText(poPar.CTENANT_EXPECTED_DELIVERY_FROM),
                     SqlText(poPar.CCREATE_BY)
                     )

                Try
                    ' The insert procedure's first column is taken as the new header number, which
                    ' links every detail row below. No returned row leaves it Nothing.
                    lcHeaderNo = loDb.SqlExecObjectQuery(Of String)(lcQuery, loConn, False).FirstOrDefault()

                Catch ex As Exception
                    loEx.Add(ex)
                End Try
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Stops before any detail rows are written when the header insert failed.
                If loEx.Haserror Then Exit Try

                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                '----INSERT DETAIL------------------------------------------------------------------------
                If poPar.OPRODUCT_LIST IsNot Nothing Then
                    If poPar.OPRODUCT_LIST.Count > 0 Then


                        For Each row In poPar.OPRODUCT_LIST
                            ' Each product sends two statements in one command: the detail insert
                            ' with the header number, quantity and typed @Price and @Diskon, then
                            ' the add-quantity-on-order call for the same product and quantity.
                            ' Quantities are inlined unquoted, so they must format as numbers.
                            lcQuery = String.Format("EXECUTE RSP_OS_INSERT_ORDER_DETAIL '{0}', '{1}', 
                                {2}, @Price, 
                                @Diskon, '{3}' ", SqlText(lcHeaderNo),
                                    SqlText(row.CPRODUCT_ID),
                                    row.IORDERING_PRODUCT_QUANTITY,
                                    SqlText(poPar.CCREATE_BY)) & vbCrLf
                            lcQuery = lcQuery + String.Format("EXECUTE RSP_OS_ADD_PRODUCT_QUANTITY_ON_ORDER '{0}', '{1}', 
                                '{2}', '{3}', 
                                {4}", VAR_CCOMPANY_ID, SqlText(poPar.CPROPERTY_ID), SqlText(poPar.CVENDOR_ID), SqlText(row.CPRODUCT_ID), row.IORDERING_PRODUCT_QUANTITY
                                    )

                            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                                Logger.Log.Debug(lcQuery)
                            End If

                            ' The same loCmd is reused for every product, so the previous row's
                            ' parameters must be cleared, or @Price and @Diskon would be added
                            ' twice on the second row.
                            loCmd.Parameters.Clear()

                            loCmd.CommandText = lcQuery

                            loParam = loDb.GetParameter("")
                            loParam.ParameterName = "@Price"
                            loParam.DbType = DbType.Decimal
                            loParam.Value = row.NORDERING_PRODUCT_PRICE
                            loCmd.Parameters.Add(loParam)

                            loCmd.CommandText = lcQuery

                            loParam = loDb.GetParameter("")
                            loParam.ParameterName = "@Diskon"
                            loParam.DbType = DbType.Decimal
                            loParam.Value = row.NORDERING_PRODUCT_DISCOUNT
                            loCmd.Parameters.Add(loParam)


                            Try
                                loDb.SqlExecNonQuery(loConn, loCmd, False)

                            Catch ex As Exception
                                loEx.Add(ex)
                            End Try
                            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                            ' The first failing product ends the loop and the method without
                            ' completing the scope, and the products after it are not processed.
                            If loEx.Haserror Then Exit Try
                        Next
                    End If
                End If

                ' A last procedure-error check on the connection before committing; Complete runs
                ' only when nothing at all was collected.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

                If loEx.Haserror Then Exit Try
                lotransactionscope.Complete()
            End Using
        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Cancels one order, then rolls back the quantities on order for its reference number, both in
    ''' one TransactionScope. The rollback runs only when the cancel collected no error.
    ''' </summary>
    Sub cancelOrder(poPar As cancelOrderDTO)

        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcQuery As String

        loDb = New R_Db()
        loConn = loDb.GetConnection("")
        loCmd = loDb.GetCommand("", 0)

        Dim R As New RSP_OS_CANCEL_ORDERResources.Resources_Dummy_Class,
            R1 As New RSP_OS_ROLLBACK_PRODUCT_QUANTITY_ON_ORDERResources.Resources_Dummy_Class

        Try
            Using lotransactionscope As New Transactions.TransactionScope(TransactionScopeOption.Required)

                R_ExternalException.R_SP_Init_Exception(loConn)

                lcQuery = String.Format("EXECUTE RSP_OS_CANCEL_ORDER
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'", VAR_CCOMPANY_ID,
                                       SqlText(poPar.CPROPERTY_ID),
                                       SqlText(poPar.CVENDOR_ID),
                                       SqlText(poPar.CTENANT_ID),
                                       SqlText(poPar.CREFERENCE_NO),
                                       SqlText(poPar.CUPDATE_BY)
                                       )


                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' Exiting here skips the quantity rollback and leaves the scope uncommitted.
                If loEx.Haserror Then Exit Try

                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Keyed by property, vendor and reference only; the tenant id used by the cancel
                ' call is not passed.
                lcQuery = String.Format("EXECUTE RSP_OS_ROLLBACK_PRODUCT_QUANTITY_ON_ORDER
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'", VAR_CCOMPANY_ID,
                                       SqlText(poPar.CPROPERTY_ID),
                                       SqlText(poPar.CVENDOR_ID),
                                       SqlText(poPar.CREFERENCE_NO)
                                       )

                Try
                    ' The rollback's own errors are collected after it runs and checked once
                    ' before Complete.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try


                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))


                If loEx.Haserror Then Exit Try
                lotransactionscope.Complete()
            End Using
        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Marks an order as delivered with an optional delivery photo and a vendor note, then commits
    ''' its quantities on order, all in one TransactionScope. Photo handling matches updateProduct,
    ''' but the storage id is read from the order header table and files are keyed by property,
    ''' vendor, tenant and reference number.
    ''' </summary>
    Sub deliverOrder(poPar As deliverOrderDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim lcQuery As String

        Dim lcStorageData As String = ""

        loDb = New R_Db()
        loConn = loDb.GetConnection("")
        loCmd = loDb.GetCommand("", 0)

        Try
            Using lotransactionscope As New Transactions.TransactionScope(TransactionScopeOption.Required)
                Dim oStorageSetupDTO As StorageSetupDTO = New StorageSetupDTO()
                Dim oSaveStorageResult As R_StorageCommon.R_SaveResult = New R_StorageCommon.R_SaveResult()

                ' Reads the order's current storage id by the full order key. No row gives
                ' Nothing, which is handled like an order without a photo.
                lcQuery = String.Format("Select CSTORAGE_ID from OST_ORDERING_HD " &
                                        " where CCOMPANY_ID = '" & VAR_CCOMPANY_ID & "' " &
                                        " AND CPROPERTY_ID = '" & SqlText(poPar.CPROPERTY_ID) & "' " &
                                        " AND CVENDOR_ID = '" & SqlText(poPar.CVENDOR_ID) & "' " &
                                        " AND CTENANT_ID = '" & SqlText(poPar.CTENANT_ID) & "' " &
                                        " AND CREFERENCE_NO = '" & SqlText(poPar.CREFERENCE_NO) & "' ")

                lcStorageData = loDb.SqlExecObjectQuery(Of String)(lcQuery, loConn, False).FirstOrDefault()

                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' An existing photo with a new one is updated, an existing photo without one is
                ' deleted, and a first photo is added according to the storage setup. With
                ' neither, storage is untouched.
                If Not String.IsNullOrWhiteSpace(lcStorageData) Then
                    If Not poPar.OPHOTO Is Nothing Then
                        loConn.Close()

                        '-> Update
                        oSaveStorageResult = R_Storage.R_StorageUtility.UpdateFile(New R_StorageCommon.R_UpdateParameter With {
                            .StorageId = lcStorageData,
                            .UploadData = poPar.OPHOTO,
                            .UserId = poPar.CUPDATE_BY
                         }, "R_StorageConnectionString")

                        loConn.Open()
                    Else
                        '-> Delete
                        loConn.Close()
                        R_Storage.R_StorageUtility.DeleteFile(New R_StorageCommon.R_DeleteParameter With {
                            .StorageId = lcStorageData,
                            .UserId = poPar.CUPDATE_BY
                         }, "R_StorageConnectionString")
                        loConn.Open()
                    End If

                Else
                    If Not poPar.OPHOTO Is Nothing Then
                        Dim leStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                        Dim leStorageType As R_StorageCommon.R_EStorageType

                        lcQuery = String.Format("Select CSTORAGE_TYPE, CSTORAGE_PROVIDER_ID from STORAGE_DATA_SETUP where CCOMPANY_ID = '" & VAR_CCOMPANY_ID & "' ")
                        oStorageSetupDTO = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lcQuery, loConn, False).FirstOrDefault()

                        If oStorageSetupDTO IsNot Nothing Then
                            loConn.Close()

                            If oStorageSetupDTO.CSTORAGE_TYPE = "0" Then
                                leStorageType = R_StorageCommon.R_EStorageType.Database
                            ElseIf oStorageSetupDTO.CSTORAGE_TYPE = "1" Then
                                leStorageType = R_StorageCommon.R_EStorageType.Cloud

                                If oStorageSetupDTO.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("azure") Then
                                    leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.AzureDrive
                                ElseIf oStorageSetupDTO.CSTORAGE_PROVIDER_ID.ToLower().Trim().Equals("google") Then
                                    leStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GoogleDrive
                                Else
                                    Throw New Exception("Storage Provider is empty")
                                End If
                            End If

                            Dim loAdd As New R_StorageCommon.R_AddParameter
                            loAdd.UserId = poPar.CUPDATE_BY
                            loAdd.StorageType = leStorageType
                            loAdd.ProviderCloudStorage = leStorageProvider
                            With loAdd.BusinessKeyParameter
                                .CCOMPANY_ID = VAR_CCOMPANY_ID
                                ' The data type OST_ORDERING_HD and keys 1 to 4 bind the file to
                                ' this order header; product photos use OSM_PRODUCT and three
                                ' keys.
                                .CDATA_TYPE = "OST_ORDERING_HD"
                                .CKEY01 = poPar.CPROPERTY_ID
                                .CKEY02 = poPar.CVENDOR_ID
                                .CKEY03 = poPar.CTENANT_ID
                                .CKEY04 = poPar.CREFERENCE_NO
                                .CKEY05 = ""
                                .CKEY06 = ""
                                .CKEY07 = ""
                                .CKEY08 = ""
                                .CKEY09 = ""
                                .CKEY10 = ""
                            End With

                            loAdd.UploadData = IIf(poPar.OPHOTO Is Nothing, DBNull.Value, poPar.OPHOTO)
                            ' The file name is the vendor id, the reference number and a 14-digit
                            ' yyyyMMddHHmmss timestamp, joined by underscores.
                            loAdd.FileName = poPar.CVENDOR_ID + "_" + poPar.CREFERENCE_NO + "_" + Date.Now.ToString("yyyyMMddHHmmss")
                            loAdd.FileExtension = "JPG"

                            oSaveStorageResult = R_Storage.R_StorageUtility.AddFile(loAdd, "R_StorageConnectionString")
                            loConn.Open()
                        End If
                    End If

                End If

                Dim lcStorageDataCheck As String

                lcStorageDataCheck = ""

                ' Whenever StorageId is Nothing or whitespace, an empty string is sent as the
                ' storage id.
                If Not String.IsNullOrWhiteSpace(oSaveStorageResult.StorageId) Then
                    lcStorageDataCheck = oSaveStorageResult.StorageId
                Else
                    lcStorageDataCheck = ""
                End If

                R_ExternalException.R_SP_Init_Exception(loConn)

                ' The storage id takes the sixth slot and the seventh is always null. The note
                ' goes as an N-prefixed Unicode literal, so delivery notes with non-ASCII
                ' characters keep them.
                lcQuery = String.Format("EXECUTE RSP_OS_DELIVER_ORDER
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'
                        ,'{5}'
                        ,null
                        ,N'{6}'
                        ,'{7}'", VAR_CCOMPANY_ID,
                     SqlText(poPar.CPROPERTY_ID),
                     SqlText(poPar.CVENDOR_ID),
                     SqlText(poPar.CTENANT_ID),
                     SqlText(poPar.CREFERENCE_NO),
                     SqlText(lcStorageDataCheck),
                     SqlText(poPar.CVENDOR_DELIVERED_NOTE),
                     SqlText(poPar.CUPDATE_BY)
                     )

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                ' A failed deliver call skips committing the quantities and leaves the scope
                ' uncommitted.
                If loEx.Haserror Then Exit Try


                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Commits the quantities that insertOrder added on order for this reference, keyed
                ' by property, vendor and reference without the tenant.
                lcQuery = String.Format("EXECUTE RSP_OS_COMMIT_PRODUCT_QUANTITY_ON_ORDER
                        '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'", VAR_CCOMPANY_ID,
                     SqlText(poPar.CPROPERTY_ID),
                     SqlText(poPar.CVENDOR_ID),
                     SqlText(poPar.CREFERENCE_NO)
                     )

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try


                If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

                If loEx.Haserror Then Exit Try
                lotransactionscope.Complete()
            End Using
        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub


    ''' <summary>
    ''' Returns the vendors available in a property, each with its schedule list attached from a
    ''' second procedure that is called once per vendor on the same connection.
    ''' </summary>
    Function getAvailableVendorList(poPar As getAvailableVendorListDTO) As List(Of getAvailableVendorListResultDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db = New R_Db()
        Dim loConn As DbConnection = loDb.GetConnection("")
        Dim lcQuery As String

        Dim loQueryVendor As List(Of getAvailableVendorListResultDTO) = New List(Of getAvailableVendorListResultDTO)

        Dim R As New RSP_OS_GET_AVAILABLE_VENDOR_LISTResources.Resources_Dummy_Class

        Dim loRtn As List(Of getAvailableVendorListResultDTO) = New List(Of getAvailableVendorListResultDTO)

        Try

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = String.Format("EXECUTE RSP_OS_GET_AVAILABLE_VENDOR_LIST '{0}'", SqlText(poPar.CPROPERTY_ID))
            Try
                ' A failed vendor query leaves the pre-built empty list, so the loop is skipped
                ' and only the collected error remains.
                loQueryVendor = loDb.SqlExecObjectQuery(Of getAvailableVendorListResultDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try


            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

            If loQueryVendor IsNot Nothing Then
                If loQueryVendor.Count > 0 Then
                    For Each row In loQueryVendor
                        lcQuery = String.Format("EXECUTE RSP_OS_GET_AVAILABLE_VENDOR_SCHEDULE '{0}','{1}'", SqlText(poPar.CPROPERTY_ID), SqlText(row.CVENDOR_ID))

                        Try
                            ' A failed schedule query is collected and the vendor is still added
                            ' without a schedule. The error is raised at the end, so the caller
                            ' then receives no list at all.
                            row.OAVAILABLE_VENDOR_SCHEDULE = loDb.SqlExecObjectQuery(Of getAvailableVendorScheduleData)(lcQuery, loConn, False)
                        Catch ex As Exception
                            loEx.Add(ex)
                        End Try


                        If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                            Logger.Log.Debug(lcQuery)
                        End If

                        ' Rows from the vendor query are copied into loRtn, and any Nothing
                        ' entries are skipped.
                        If row IsNot Nothing Then
                            loRtn.Add(row)
                        End If


                    Next
                End If
            End If


            ' The procedure-error check runs once, after all vendor and schedule calls, and
            ' collects whatever they reported on the connection.
            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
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
    ''' Returns the transaction status list. The procedure takes no arguments, not even the company
    ''' id.
    ''' </summary>
    Function getTransactionStatusList() As List(Of getTransactionStatusListDTO)
        Dim loEx As R_Exception = New R_Exception()
        Dim loDb As R_Db = New R_Db()
        Dim loConn As DbConnection = loDb.GetConnection("")
        Dim lcQuery As String

        Dim loResult As List(Of getTransactionStatusListDTO) = New List(Of getTransactionStatusListDTO)

        Try

            R_ExternalException.R_SP_Init_Exception(loConn)

            lcQuery = "EXECUTE RSP_OS_GET_TRANSACTION_STATUS_LIST"
            Try
                loResult = loDb.SqlExecObjectQuery(Of getTransactionStatusListDTO)(lcQuery, loConn, False)
            Catch ex As Exception
                loEx.Add(ex)
            End Try


            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If System.Configuration.ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Error(ex)
            End If
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
        Return loResult

    End Function

    ''' <summary>
    ''' Turns any value into text for a single-quoted SQL literal: Nothing becomes an empty string
    ''' and every single quote is doubled, so it's becomes it''s. Non-string values pass through
    ''' their own ToString first.
    ''' </summary>
    Private Shared Function SqlText(poValue As Object) As String
        If poValue Is Nothing Then
            Return ""
        End If
        Return poValue.ToString().Replace("'", "''")
    End Function

    ''' <summary>
    ''' Holds the first row of the order photo procedure in getOrderDetail. Only CSTORAGE_ID is read
    ''' there; the photo bytes come from storage instead.
    ''' </summary>
    Public Class storageAndPhotoOrderDTO
        Public Property CSTORAGE_ID As String
        Public Property OPHOTO As Byte()
    End Class

End Class
