Imports System.Data.Common
Imports GalteLio.maintainBookingFacilityDTO
Imports System.Transactions
Imports System.Configuration
Imports R_Common
Imports R_BackEnd

''' <summary>
''' Booking-facility data access. Each public member builds one SQL batch from its DTO and runs it
''' through R_Db, on a connection it opens and closes itself. Failures are collected in an
''' R_Exception that is thrown only after the connection has been released.
''' </summary>
Public Class WSV00100CLS

    ''' <summary>
    ''' Returns facility rows for a property and culture. The third argument comes from
    ''' LACTIVE_FACILITY and is quoted without the N prefix, unlike the first two.
    ''' </summary>
    Public Function getFacilityList(ByVal loParam As getFacilityListDTO) As List(Of getFacilityListResultDTO)
        ' Errors are gathered here rather than thrown from the Catch. That way the Finally block
        ' always closes the connection before ThrowExceptionIfErrors raises them at the end.
        Dim loEx As New R_Exception
        Dim loResult As New List(Of getFacilityListResultDTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loCmd As DbCommand
        Dim loConn As DbConnection

        ' The connection is obtained before the Try, so a failure here propagates directly and is
        ' neither added to loEx nor logged.
        loConn = loDb.GetConnection("")

        Try
            ' Every string argument passes through EscapeSqlValue, which doubles single quotes so
            ' that O'Hara becomes O''Hara and stays inside its literal. N'...' marks a literal as
            ' Unicode.
            lcQuery = String.Format("EXEC RSP_BF_GET_FACILITY_LIST N'{0}', N'{1}', '{2}'", EscapeSqlValue(loParam.CPROPERTY_ID), EscapeSqlValue(loParam.CCULTURE_ID), EscapeSqlValue(loParam.LACTIVE_FACILITY))

            ' Rows are mapped onto the DTO type given as the generic argument. The trailing False
            ' is passed the same way in every call in this class that supplies its own connection.
            loResult = loDb.SqlExecObjectQuery(Of getFacilityListResultDTO)(lcQuery, loConn, False)
            ' The query text is logged only after the call returns, so a failing query is not
            ' written by this Debug line; the Catch logs the exception instead. The setting must
            ' equal the exact string "1".
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
            End If
            loEx.Add(ex)
        Finally
            ' Close is skipped for a connection that is already closed. Dispose runs either way
            ' and the reference is cleared.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        ' Throws one exception carrying everything gathered in loEx. When nothing was added,
        ' execution falls through to return the list produced by the query.
        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

    ''' <summary>
    ''' Returns units for a tenant within a property, passing three Unicode string arguments in
    ''' property, tenant, language order.
    ''' </summary>
    Public Function getUnitTenant(ByVal loParam As getUnitTenantDTO) As List(Of getUnitTenantResultDTO)
        Dim loEx As New R_Exception
        Dim loResult As New List(Of getUnitTenantResultDTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As DbConnection

        loConn = loDb.GetConnection("")

        Try
            ' The With block lets the leading-dot names below read the DTO's properties.
            With loParam
                lcQuery = String.Format(" EXECUTE RSP_BP_GET_TENANT_UNIT N'{0}',N'{1}',N'{2}' ", EscapeSqlValue(.CPROPERTY_ID), EscapeSqlValue(.CTENANT_ID), EscapeSqlValue(.CLANGUAGE_ID))
            End With


            loResult = loDb.SqlExecObjectQuery(Of getUnitTenantResultDTO)(lcQuery, loConn, False)
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Adds or updates a facility booking together with its booked time slots, in one batch run
    ''' inside a transaction. For CACTION "ADD" the first row produced by the procedure is returned;
    ''' otherwise the caller gets the empty instance created at declaration.
    ''' </summary>
    Public Function maintainBookingFacility(ByVal poPar As maintainBookingFacilityDTO) As maintainBookingFacilityResultDTO
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loResult As maintainBookingFacilityResultDTO = New maintainBookingFacilityResultDTO
        Dim loDbResult As New List(Of maintainBookingFacilityResultDTO)
        Dim lcQuery As String
        ' Starts as Nothing and is assigned only inside the scope, so the Finally block's null
        ' test also covers failures that occur before GetConnection runs.
        Dim loConn As DbConnection = Nothing
        Dim loRes As New RSP_BF_MAINTAIN_BOOKING_FACILITYResources.Resources_Dummy_Class

        Try
            ' TransactionScopeOption.Required joins an ambient transaction if one exists or starts
            ' a new one. TimeSpan(0, 10, 0) sets a ten-minute timeout, after which the transaction
            ' is aborted.
            Using loTransactionScope As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Required, New TimeSpan(0, 10, 0))

                loConn = loDb.GetConnection("")

                ' R_SP_Init_Exception is called on the connection before the procedure runs and
                ' R_SP_Get_Exception after it, and the value read by the second call is added to
                ' loEx. Keep this pair around the execution.
                R_ExternalException.R_SP_Init_Exception(loConn)

                ' The batch starts by declaring a table variable of the RDT_BOOKING_TIME_LIST
                ' type. It is always declared and always passed as the last procedure argument,
                ' even when no rows are inserted into it.
                lcQuery = "DECLARE @CBOOKING_TIME_LIST AS RDT_BOOKING_TIME_LIST" & vbCrLf

                ' A Nothing or empty list skips the inserts, so the procedure receives an empty
                ' table.
                If poPar.CBOOKING_TIME_LIST IsNot Nothing AndAlso poPar.CBOOKING_TIME_LIST.Count > 0 Then
                    For Each loItem In poPar.CBOOKING_TIME_LIST
                        ' One INSERT line is added per slot, tagged with the booking's property,
                        ' its booking number and the fixed code '120010' that is also the
                        ' procedure's second argument. With two slots the batch becomes the
                        ' DECLARE line, two INSERT lines and the EXECUTE line. ISEQ_NO is written
                        ' as an unquoted number.
                        lcQuery += String.Format("INSERT INTO @CBOOKING_TIME_LIST (CPROPERTY_ID, CTRANSACTION_CODE	
                             , CBOOKING_NO, ISEQ_NO, CBOOKING_START_TIME, CBOOKING_END_TIME)
                             VALUES ('{0}', '120010', '{1}',{2}, '{3}', '{4}' )", EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBOOKING_NO),
                             loItem.ISEQ_NO, EscapeSqlValue(loItem.CBOOKING_START_TIME), EscapeSqlValue(loItem.CBOOKING_END_TIME)) _
                             + vbCrLf
                    Next
                End If
                ' Twenty-three placeholders fill the procedure arguments in the order listed.
                ' {16}, {18} and {19} (ITOTAL_PERSON, NBOOKING_FEE, NVAT_AMOUNT) are unquoted
                ' numbers. InvariantCulture makes them use a period as the decimal separator, so a
                ' fee of 1500.5 is written as 1500.5 whatever the server's regional settings.
                lcQuery += String.Format(Globalization.CultureInfo.InvariantCulture, "EXECUTE RSP_BF_MAINTAIN_BOOKING_FACILITY
                      '{0}','120010','{1}','{2}','{3}','{4}'
                     ,'{5}','{6}' ,'{7}' ,'{8}','{9}','{10}'
                     ,'{11}','{12}','{13}','{14}','{15}',{16}
                     ,'{17}',{18},{19}, '{20}', '{21}', '{22}', @CBOOKING_TIME_LIST", EscapeSqlValue(poPar.CPROPERTY_ID) _
                     , EscapeSqlValue(poPar.CREFERENCE_DATE), EscapeSqlValue(poPar.CBOOKING_NO), EscapeSqlValue(poPar.LTENANT), EscapeSqlValue(poPar.CTENANT_ID), EscapeSqlValue(poPar.CUNIT_ID) _
                     , EscapeSqlValue(poPar.CGUEST_NAME), EscapeSqlValue(poPar.CGUEST_PHONE_NO), EscapeSqlValue(poPar.CGUEST_ADDRESS), EscapeSqlValue(poPar.CGUEST_CITY), EscapeSqlValue(poPar.CGUEST_ZIP_CODE) _
                     , EscapeSqlValue(poPar.CBOOKING_EMAIL_ADDRESS), EscapeSqlValue(poPar.CBOOKED_BY), EscapeSqlValue(poPar.CFACILITY_CODE), EscapeSqlValue(poPar.CVENUE_CODE), EscapeSqlValue(poPar.CBOOKING_DATE) _
                     , poPar.ITOTAL_PERSON, EscapeSqlValue(poPar.CPAYMENT_TYPE), poPar.NBOOKING_FEE, poPar.NVAT_AMOUNT, EscapeSqlValue(poPar.CDESCRIPTION) _
                     , EscapeSqlValue(poPar.CACTION), EscapeSqlValue(poPar.CUSER_LOGIN_ID))

                ' Only "ADD" reads a result set. Every other CACTION value runs the batch as a
                ' non-query and leaves the default result object in place.
                If poPar.CACTION = "ADD" Then
                    loDbResult = loDb.SqlExecObjectQuery(Of maintainBookingFacilityResultDTO)(lcQuery, loConn, False)

                    If loDbResult IsNot Nothing Then
                        ' FirstOrDefault yields Nothing when the procedure returns no rows and
                        ' replaces the pre-built instance, so an ADD can hand Nothing to the
                        ' caller.
                        loResult = loDbResult.FirstOrDefault
                    End If
                Else
                    ' The final 0 argument is passed the same way in every non-query call in this
                    ' class.
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                End If

                If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                ' Errors reported through R_SP_Get_Exception join any exception already caught, so
                ' both kinds are raised together.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

                ' When errors exist, the throw happens inside the Using, so Complete is never
                ' reached and disposing the scope rolls the transaction back. The outer Catch then
                ' adds the thrown exception to loEx, and it is raised again after the connection
                ' is released.
                If loEx.Haserror Then
                    loEx.ThrowExceptionIfErrors()
                Else

                    ' Complete only marks the transaction for commit; the commit happens when the
                    ' Using block disposes the scope.
                    loTransactionScope.Complete()
                End If
            End Using
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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

        ' Reached only after the Finally block, so any error from the batch, the procedure or the
        ' scope surfaces here with the connection already closed.
        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Returns one page of bookings. iPAGE_NO and iROW_PER_PAGE are written as bare numbers and
    ''' LHISTORY is quoted without N, so page 2 with 20 rows per page ends the call with "2, 20".
    ''' </summary>
    Public Function getBookingFacilityList(ByVal loParam As getBookingFacilityListDTO) As List(Of getBookingFacilityListResultDTO)
        Dim loEx As New R_Exception
        Dim loResult As New List(Of getBookingFacilityListResultDTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As DbConnection

        loConn = loDb.GetConnection("")

        Try
            With loParam
                lcQuery = String.Format(" EXEC RSP_BF_GET_BOOKING_LIST_TOTAL_FEE N'{0}', N'{1}', N'{2}', '{3}', N'{4}', {5}, {6} ", EscapeSqlValue(.CPROPERTY_ID), EscapeSqlValue(.CCULTURE_ID), _
                                            EscapeSqlValue(.CPROGRAM_ID), EscapeSqlValue(.LHISTORY), EscapeSqlValue(.CUSER_LOGIN_ID), .iPAGE_NO, .iROW_PER_PAGE)

            End With
            loResult = loDb.SqlExecObjectQuery(Of getBookingFacilityListResultDTO)(lcQuery, loConn, False)

            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Returns the first detail row for one booking number. When the procedure returns no rows,
    ''' FirstOrDefault yields Nothing, which replaces the instance created at declaration.
    ''' </summary>
    Public Function getBookingFacilityDetail(ByVal loParam As getBookingFacilityDetailDTO) As getBookingFacilityDetailResultDTO
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loRtn As New getBookingFacilityDetailResultDTO
        Dim loResult As List(Of getBookingFacilityDetailResultDTO)
        Dim lcQuery As String
        Dim loData As DataTable
        Dim loConn As DbConnection
        Dim ltTemp As DateTime

        loConn = loDb.GetConnection("")

        Try

            With loParam
                lcQuery = String.Format(" EXECUTE RSP_BF_GET_BOOKING_DETAIL N'{0}',N'{1}',N'{2}' ", EscapeSqlValue(.CPROPERTY_ID) _
                                        , EscapeSqlValue(.CBOOKING_NO), EscapeSqlValue(.CCULTURE_ID))
            End With


            loResult = loDb.SqlExecObjectQuery(Of getBookingFacilityDetailResultDTO)(lcQuery, loConn, False)

            loRtn = loResult.FirstOrDefault
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Returns the venues of one facility. The fourth argument is always the literal 'True' and is
    ''' not taken from the DTO.
    ''' </summary>
    Public Function getFacilityVenue(ByVal loParam As getFacilityVenueDTO) As List(Of getFacilityVenueResultDTO)
        Dim loEx As New R_Exception
        Dim loResult As New List(Of getFacilityVenueResultDTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As DbConnection

        loConn = loDb.GetConnection("")

        Try
            lcQuery = String.Format("EXEC RSP_BF_GET_VENUE_LIST N'{0}', N'{1}', N'{2}','{3}' ", EscapeSqlValue(loParam.CPROPERTY_ID) _
                                    , EscapeSqlValue(loParam.CFACILITY_CODE), EscapeSqlValue(loParam.CCULTURE_ID), "True")

            loResult = loDb.SqlExecObjectQuery(Of getFacilityVenueResultDTO)(lcQuery, loConn, False)
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Returns the venue schedule for a booking date. The venue code comes from the DTO's
    ''' CCVENUE_CODE property, and the date is passed as a Unicode string literal, so its format is
    ''' whatever the caller supplied.
    ''' </summary>
    Public Function getFacilityAvailableSlot(ByVal loParam As getFacilityAvailableSlotDTO) As List(Of getFacilityAvailableSlotResultDTO)
        Dim loEx As New R_Exception
        Dim loResult As New List(Of getFacilityAvailableSlotResultDTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As DbConnection

        loConn = loDb.GetConnection("")
        Try
            lcQuery = String.Format("EXEC RSP_BF_GET_VENUE_SCHEDULE N'{0}', N'{1}', N'{2}', N'{3}' ", _
                                    EscapeSqlValue(loParam.CPROPERTY_ID), EscapeSqlValue(loParam.CFACILITY_CODE), EscapeSqlValue(loParam.CCVENUE_CODE), EscapeSqlValue(loParam.CBOOKING_DATE))

            loResult = loDb.SqlExecObjectQuery(Of getFacilityAvailableSlotResultDTO)(lcQuery, loConn, False)

            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Confirms a booking's payment with a reference number. No TransactionScope is created here,
    ''' so the procedure's changes are not wrapped in a transaction by this method.
    ''' </summary>
    Public Sub confirmPaymentBookingFacility(ByVal poParam As confirmPaymentBookingFacilityDTO)
        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loResult As String
        Dim loConn As DbConnection = Nothing

        loConn = loDb.GetConnection("")
        Try
            With poParam
                R_ExternalException.R_SP_Init_Exception(loConn)

                lcQuery = String.Format(" EXECUTE RSP_BF_CONFIRM_PAYMENT_BOOKING N'{0}',N'{1}',N'{2}',N'{3}' ", _
                           EscapeSqlValue(.CPROPERTY_ID), EscapeSqlValue(.CBOOKING_NO), EscapeSqlValue(.CREF_NO), EscapeSqlValue(.CUSER_LOGIN_ID))

                ' The inner Try keeps an execution failure from skipping the R_SP_Get_Exception
                ' read below, so both the exception and the procedure-reported errors end up in
                ' loEx.
                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

                ' Because the inner Catch absorbed any failure, this logs the query text even when
                ' execution failed, unlike the query methods above.
                If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If
            End With
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Reschedules a booking to a new date, venue and head count. The replacement time slots are
    ''' sent as a table variable, built the same way as in maintainBookingFacility, inside a
    ''' transaction with the default timeout.
    ''' </summary>
    Public Sub rescheduleBookingFacility(ByVal poPar As rescheduleBookingFacilityDTO)
        Dim lcQuery As String
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As DbConnection = loDb.GetConnection("")
        Dim loRes As New RSP_BF_RESCHEDULE_BOOKING_FACILITYResources.Resources_Dummy_Class

        Try
            Using loTransactionScope As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Required)

                R_ExternalException.R_SP_Init_Exception(loConn)

                ' The table variable is declared even with no slots, so the EXECUTE line below can
                ' always reference @CBOOKING_TIME_LIST.
                lcQuery = "DECLARE @CBOOKING_TIME_LIST AS RDT_BOOKING_TIME_LIST" & vbCrLf

                If poPar.CBOOKING_TIME_LIST IsNot Nothing AndAlso poPar.CBOOKING_TIME_LIST.Count > 0 Then
                    For Each loItem In poPar.CBOOKING_TIME_LIST
                        lcQuery += String.Format("INSERT INTO @CBOOKING_TIME_LIST (CPROPERTY_ID, CTRANSACTION_CODE	
                                 , CBOOKING_NO, ISEQ_NO, CBOOKING_START_TIME, CBOOKING_END_TIME)
                                 VALUES ('{0}', '120010', '{1}',{2}, '{3}', '{4}' )", EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBOOKING_NO) _
                                 , loItem.ISEQ_NO, EscapeSqlValue(loItem.CBOOKING_START_TIME), EscapeSqlValue(loItem.CBOOKING_END_TIME)) _
                                 + vbCrLf
                    Next
                End If
                ' INEW_TOTAL_PERSON in {5} is written as an unquoted number. The fixed '120010'
                ' matches the value placed in the INSERT rows.
                lcQuery += String.Format("EXECUTE RSP_BF_RESCHEDULE_BOOKING_FACILITY
                      '{0}','120010','{1}','{2}','{3}','{4}'
                      ,{5},'{6}', @CBOOKING_TIME_LIST", EscapeSqlValue(poPar.CPROPERTY_ID), EscapeSqlValue(poPar.CBOOKING_NO), EscapeSqlValue(poPar.CFACILITY_CODE), EscapeSqlValue(poPar.CVENUE_CODE) _
                     , EscapeSqlValue(poPar.CNEW_BOOKING_DATE), poPar.INEW_TOTAL_PERSON, EscapeSqlValue(poPar.CUSER_LOGIN_ID))
                ' Execution failures are collected rather than thrown. The procedure-reported
                ' errors can then still be read, and the scope can be left without committing.
                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))

                ' Exit Try leaves the Using block without calling Complete, so the scope rolls
                ' back. The gathered errors are thrown after the Finally block.
                If loEx.Haserror Then Exit Try
                loTransactionScope.Complete()
            End Using
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Returns the fee the procedure computes for a facility, venue, date and time. ITIME is an
    ''' unquoted number and LTENANT a quoted value without N. Nothing is returned when the procedure
    ''' produces no row.
    ''' </summary>
    Public Function getTotalBookingFee(ByVal loParam As getTotalBookingFeeDTO) As getTotalBookingFeeResultDTO
        Dim loEx As New R_Exception
        Dim loResult As New getTotalBookingFeeResultDTO
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As DbConnection

        loConn = loDb.GetConnection("")

        Try
            With loParam
                lcQuery = String.Format(" EXECUTE RSP_BF_GET_TOTAL_BOOKING_FEE  N'{0}',N'{1}',N'{2}',N'{3}',{4},'{5}' ", EscapeSqlValue(.CPROPERTY_ID) _
                                         , EscapeSqlValue(.CFACILITY_CODE), EscapeSqlValue(.CVENUE_CODE), EscapeSqlValue(.CBOOKING_DATE), .ITIME, EscapeSqlValue(.LTENANT))
            End With
            ' FirstOrDefault is applied directly to the list returned by the call.
            loResult = loDb.SqlExecObjectQuery(Of getTotalBookingFeeResultDTO)(lcQuery, loConn, False).FirstOrDefault()

            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Cancels a booking with a reason text. Like the payment confirmation, it runs without a
    ''' TransactionScope.
    ''' </summary>
    Public Sub cancelBookingFacility(ByVal poParam As cancelBookingFacilityDTO)
        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loRes As New RSP_BF_CANCEL_BOOKINGResources.Resources_Dummy_Class

        Dim loConn As DbConnection = loDb.GetConnection("")
        Try
            R_ExternalException.R_SP_Init_Exception(loConn)

            With poParam
                R_ExternalException.R_SP_Init_Exception(loConn)

                lcQuery = String.Format(" EXECUTE RSP_BF_CANCEL_BOOKING N'{0}',N'{1}',N'{2}',N'{3}' ", EscapeSqlValue(.CPROPERTY_ID) _
                                            , EscapeSqlValue(.CBOOKING_NO), EscapeSqlValue(.CCANCEL_REASON), EscapeSqlValue(.CUSER_LOGIN_ID))

                ' The failure is collected so the R_SP_Get_Exception result below is still read
                ' and added.
                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try
                If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If

                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
            End With

            loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Checks a booking in and returns the first row produced by the procedure, or Nothing when it
    ''' returns none.
    ''' </summary>
    Public Function checkinBookingFacility(ByVal loParam As checkinBookingFacilityDTO) As checkinBookingFacilityResultDTO
        Dim loEx As New R_Exception
        Dim loResult As New checkinBookingFacilityResultDTO
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As DbConnection

        loConn = loDb.GetConnection("")
        Try
            With loParam
                lcQuery = String.Format(" EXECUTE RSP_BF_CHECKIN_BOOKING N'{0}',N'{1}',N'{2}' ", EscapeSqlValue(.CPROPERTY_ID) _
                                            , EscapeSqlValue(.CBOOKING_NO), EscapeSqlValue(.CUSER_LOGIN_ID))
            End With
            loResult = loDb.SqlExecObjectQuery(Of checkinBookingFacilityResultDTO)(lcQuery, loConn, False).FirstOrDefault()

            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Returns the rows the procedure finds for a property and user login, in the order the
    ''' procedure produces them.
    ''' </summary>
    Public Function getTenantProperty(ByVal loParam As getTenantPropertyDTO) As List(Of getTenantPropertyResultDTO)
        Dim loEx As New R_Exception
        Dim loResult As New List(Of getTenantPropertyResultDTO)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As DbConnection

        loConn = loDb.GetConnection("")

        Try
            With loParam
                lcQuery = String.Format(" EXECUTE RSP_BF_GET_TENANT_PROPERTY N'{0}',N'{1}' ", EscapeSqlValue(.CPROPERTY_ID), EscapeSqlValue(.CUSER_LOGIN_ID))
            End With
            loResult = loDb.SqlExecObjectQuery(Of getTenantPropertyResultDTO)(lcQuery, loConn, False)

            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Submits an e-form entry. ISEQ_NO and IQTY are written as bare numbers, while CWORK_ITEM_LIST
    ''' goes as a single Unicode string, so any list structure inside it must already be encoded by
    ''' the caller.
    ''' </summary>
    Public Sub submitOngoingEForm(ByVal poParam As submitOngoingEFormDTO)
        Dim loEx As New R_Exception
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loResult As String
        Dim loConn As DbConnection = Nothing

        loConn = loDb.GetConnection("")
        Try
            With poParam
                R_ExternalException.R_SP_Init_Exception(loConn)

                lcQuery = String.Format(" EXECUTE RSP_BP_SUBMIT_ONGOING_EFORM N'{0}',N'{1}',N'{2}',N'{3}',N'{4}',N'{5}',{6},N'{7}',{8},N'{9}' ", _
                           EscapeSqlValue(.CPROPERTY_ID), EscapeSqlValue(.CUSER_LOGIN_ID), EscapeSqlValue(.CLANGUAGE_ID), EscapeSqlValue(.CTRANSACTION_CODE), EscapeSqlValue(.CREFERENCE_DATE), EscapeSqlValue(.CREFERENCE_NO), .ISEQ_NO, _
                           EscapeSqlValue(.CWORK_ITEM_LIST), .IQTY, EscapeSqlValue(.CUSER_APPR_NOTES))

                Try
                    loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                ' Procedure-reported errors are collected even when the execution itself threw,
                ' because the inner Catch absorbed that exception.
                loEx.Add(R_ExternalException.R_SP_Get_Exception(loConn))
                If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                    Logger.Log.Debug(lcQuery)
                End If
            End With
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Returns the first e-form detail row identified by property, transaction code, reference date
    ''' and reference number, or Nothing when there is none.
    ''' </summary>
    Public Function getEFormDetail(ByVal loParam As getEFormDetailDTO) As getEFormDetailResultDTO
        Dim loEx As New R_Exception
        Dim loResult As New getEFormDetailResultDTO
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As DbConnection

        loConn = loDb.GetConnection("")

        Try
            With loParam
                lcQuery = String.Format(" EXECUTE RSP_BP_GET_EFORM_DETAIL N'{0}',N'{1}',N'{2}',N'{3}' ", EscapeSqlValue(.CPROPERTY_ID), EscapeSqlValue(.CTRANSACTION_CODE), EscapeSqlValue(.CREFERENCE_DATE), EscapeSqlValue(.CREFERENCE_NO))
            End With
            loResult = loDb.SqlExecObjectQuery(Of getEFormDetailResultDTO)(lcQuery, loConn, False).FirstOrDefault()

            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Returns the rules record of a facility in one language. This SqlExecObjectQuery overload is
    ''' given only the query text, so the method opens and closes no connection itself and needs no
    ''' Finally block.
    ''' </summary>
    Public Function GetFacilityRules(ByVal poPar As getFacilityRulesDTO) As getFacilityRulesResultDTO
        Dim loEx As New R_Exception
        Dim loResult As getFacilityRulesResultDTO
        Try
            Dim loDb As New R_Db()

            Dim lcQuery As String = String.Format("EXECUTE RSP_BF_GET_FACILITY_RULES 
                         '{0}'
                        ,'{1}'
                        ,'{2}'", EscapeSqlValue(poPar.CPROPERTY_ID) _
                               , EscapeSqlValue(poPar.CFACILITY_CODE) _
                               , EscapeSqlValue(poPar.CLANGUAGE_ID))

            ' FirstOrDefault gives Nothing when no rules row exists, and that Nothing is returned
            ' as is.
            loResult = loDb.SqlExecObjectQuery(Of getFacilityRulesResultDTO)(lcQuery).FirstOrDefault()

            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
            End If
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

    ''' <summary>
    ''' Returns image ids with their stored URL data for one facility rule, reading tables directly
    ''' rather than through a procedure.
    ''' </summary>
    Public Function GetImgIdURLDataRules(ByVal poPar As getFacilityRulesDTO) As List(Of getFacilityRulesImgIdURLList)
        Dim loEx As New R_Exception
        Dim loResult As New List(Of getFacilityRulesImgIdURLList)
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loConn As DbConnection

        loConn = loDb.GetConnection("")

        Try
            ' BFM_FACILITY_RULES_IMAGE is joined to STORAGE_DATA_TABLE on CSTORAGE_ID, so an image
            ' whose storage id has no matching row is left out. Property, facility and rules code
            ' are each escaped and concatenated into the filter.
            lcQuery = String.Format(" select a.CIMAGE_ID, b.CURL_DATA from BFM_FACILITY_RULES_IMAGE a  " &
                      " INNER JOIN STORAGE_DATA_TABLE b on b.CSTORAGE_ID = a.CSTORAGE_ID " &
                      " where CPROPERTY_ID = '" + CStr(EscapeSqlValue(poPar.CPROPERTY_ID)) + "' " &
                      " And CFACILITY_CODE = '" + CStr(EscapeSqlValue(poPar.CFACILITY_CODE)) + "' " &
                      " And CRULES_CODE = '" + CStr(EscapeSqlValue(poPar.CRULES_CODE)) + "'")


            loResult = loDb.SqlExecObjectQuery(Of getFacilityRulesImgIdURLList)(lcQuery, loConn, False)

            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.Debug(lcQuery)
            End If
        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString() = "1" Then
                Logger.Log.[Error](ex)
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
    ''' Doubles each single quote in a string and returns any other value unchanged, so numbers keep
    ''' their type for String.Format. For example, "it's" becomes "it''s", while 5 stays 5 and is
    ''' then formatted without quotes where the template has none.
    ''' </summary>
    Private Shared Function EscapeSqlValue(ByVal poValue As Object) As Object
        If TypeOf poValue Is String Then
            Return CStr(poValue).Replace("'", "''")
        End If
        Return poValue
    End Function
End Class
