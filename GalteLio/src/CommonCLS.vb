' Runs the back-end database calls for e-forms, working permits, admin login and related lookups:
' each public method builds one SQL statement from its parameter object and executes it through
' R_Db. Every method has the same shape. It gets a connection, formats a stored procedure call or
' SELECT with values passed through SqlStr, executes it, optionally logs the statement, and
' collects any exception into an R_Exception. The Finally block closes and disposes the connection
' before ThrowExceptionIfErrors is called, so errors reach the caller only after cleanup. Methods
' that bracket execution with R_SP_Init_Exception and R_SP_Get_Exception also gather errors
' reported on that same connection.
Imports System.Configuration
Imports R_BackEnd
Imports R_Common

''' <summary>
''' Holds no fields; each call creates its own R_Db and connection, so the methods share no state
''' and can be called in any order.
''' </summary>
Public Class CommonCLS


    ''' <summary>
    ''' Returns the rows of RSP_BP_GET_TERM_CONDITION for a property and transaction code; on
    ''' failure the exception is logged and collected, and the caller gets an error instead of a
    ''' partial list.
    ''' </summary>
    Public Function GetTermAndCondition(ByVal poPar As GetTermAndConditionPar) As List(Of RSP_BP_GET_TERM_CONDITION_DTO)
        ' Gathers every exception caught in the method so that one error object reaches the caller
        ' at the end.
        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of RSP_BP_GET_TERM_CONDITION_DTO)
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection


        ' The connection is obtained outside the Try, so a failure here propagates directly
        ' without being logged or collected.
        lcCon = lcDb.GetConnection()

        Try

            ' Both values are quoted as SQL string literals; SqlStr doubles any embedded single
            ' quote, so a property ID of AB'C becomes 'AB''C' and stays one literal.
            lcQuery = String.Format("EXECUTE RSP_BP_GET_TERM_CONDITION 
                  '{0}'
                 ,'{1}'", SqlStr(poPar.CPROPERTY_ID),
                          SqlStr(poPar.CTRANSACTION_CODE)
                         )

            ' Runs on lcCon, the connection the Finally block closes.
            lcRtn = lcDb.SqlExecObjectQuery(Of RSP_BP_GET_TERM_CONDITION_DTO)(lcQuery, lcCon, False)

            ' The debug log is written only after the query succeeds, so a failed statement
            ' reaches the log only as the exception in the Catch below; the USE_LOG key has to
            ' exist, because ToString is called on the setting directly.
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            ' The exception is kept in lcEx instead of propagating, and is raised at the end by
            ' ThrowExceptionIfErrors after the connection has been cleaned up.
            lcEx.Add(ex)

        Finally
            ' Closes only when not already closed, then disposes and clears the reference; this
            ' runs on success and failure alike.
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                ' Dispose follows Close, so the connection object is released even when Close was
                ' skipped because it was already closed.
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        ' Raises whatever lcEx collected; when nothing was collected the method returns lcRtn.
        lcEx.ThrowExceptionIfErrors()
        Return lcRtn
    End Function

    ''' <summary>
    ''' Saves a working permit header together with its item list in one SQL batch, collecting both
    ''' thrown exceptions and errors the procedure reports on the connection.
    ''' </summary>
    Public Sub MaintainWorkingPermit(ByVal poPar As MaintainWorkingPermitPar)
        Dim lcEx As New R_Exception
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection
        Dim lcError As New RSP_BP_MAINTAIN_WORKKING_PERMITResources.Resources_Dummy_Class()

        lcCon = lcDb.GetConnection()

        Try
            ' Prepares error capture on lcCon before anything runs, so the paired
            ' R_SP_Get_Exception after execution can read what was recorded on this connection.
            R_BackEnd.R_ExternalException.R_SP_Init_Exception(lcCon)

            ' The table variable, the INSERTs and the EXECUTE must travel in one batch string,
            ' because a T-SQL table variable exists only within the batch that declares it.
            lcQuery = "DECLARE @CWORKING_LIST AS RDT_WORKING_LIST" & vbCrLf

            ' With a null or empty list only the DECLARE and the EXECUTE are sent, so the
            ' procedure receives an empty table rather than an error.
            If poPar.OWORKING_LIST IsNot Nothing AndAlso poPar.OWORKING_LIST.Count > 0 Then

                ' Each item becomes one INSERT row that repeats the header's property, transaction
                ' code, reference date and reference number, taking only sequence number, item
                ' list, quantity and description from the item; two items give two INSERT lines
                ' before the EXECUTE.
                For Each wl As WorkingList In poPar.OWORKING_LIST
                    ' ISEQ_NO and IQTY sit unquoted at {4} and {6}, so they are written in their
                    ' own ToString form; the other six go in as quoted literals.
                    lcQuery += String.Format("INSERT INTO @CWORKING_LIST (CPROPERTY_ID, CTRANSACTION_CODE	
                            , CREFERENCE_DATE, CREFERENCE_NO, ISEQ_NO, CWORK_ITEM_LIST, IQTY, CDESCRIPTION)
                            VALUES ('{0}', '{1}', '{2}', '{3}', 
                            {4}, '{5}', {6}, '{7}' )",
                                SqlStr(poPar.CPROPERTY_ID),
                                SqlStr(poPar.CTRANSACTION_CODE),
                                SqlStr(poPar.CREFERENCE_DATE),
                                SqlStr(poPar.CREFERENCE_NO),
                                SqlStr(wl.ISEQ_NO),
                                SqlStr(wl.CWORK_ITEM_LIST),
                                SqlStr(wl.IQTY),
                                SqlStr(wl.CDESCRIPTION)
                                ) & vbCrLf
                Next

            End If

            ' Twenty quoted scalars fill the first twenty parameters, @CWORKING_LIST is passed as
            ' the twenty-first, and COVT_DESC comes last as {20}; adding a parameter means
            ' shifting every index after the insertion point.
            lcQuery += String.Format("EXECUTE RSP_BP_MAINTAIN_WORKKING_PERMIT 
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
                 ,'{11}'
                 ,'{12}'
                 ,'{13}'
                 ,'{14}'
                 ,'{15}'
                 ,'{16}'
                 ,'{17}'
                 ,'{18}'
                 ,'{19}'
                 ,@CWORKING_LIST
                 ,'{20}'",
                SqlStr(poPar.CPROPERTY_ID),
                SqlStr(poPar.CTRANSACTION_CODE),
                SqlStr(poPar.CREFERENCE_DATE),
                SqlStr(poPar.CREFERENCE_NO),
                SqlStr(poPar.CUNIT_TYPE),
                SqlStr(poPar.CTENANT_ID),
                SqlStr(poPar.CPIC_NAME),
                SqlStr(poPar.CPHONE_NO),
                SqlStr(poPar.CWORK_SCH_DATE_FROM),
                SqlStr(poPar.CWORK_SCH_DATE_TO),
                SqlStr(poPar.CWORK_SCH_TIME_FROM),
                SqlStr(poPar.CWORK_SCH_TIME_TO),
                SqlStr(poPar.CVENDOR_NAME),
                SqlStr(poPar.CVENDOR_PIC),
                SqlStr(poPar.CVENDOR_PHONE_NO),
                SqlStr(poPar.CTERMCONDITION),
                SqlStr(poPar.CTRANSACTION_STATUS),
                SqlStr(poPar.COVT_FOR),
                SqlStr(poPar.COVT_ZONE),
                SqlStr(poPar.CACTION),
                SqlStr(poPar.COVT_DESC)
                )

            ' The inner Try keeps an execution error from skipping the next line, so both the
            ' exception and any error recorded on lcCon are collected.
            Try
                lcDb.SqlExecNonQuery(lcQuery, lcCon, False)
            Catch ex As Exception
                lcEx.Add(ex)
            End Try
            ' Runs after execution on the same connection; its result is added to lcEx alongside
            ' any caught exception.
            lcEx.Add(R_BackEnd.R_ExternalException.R_SP_Get_Exception(lcCon))

            ' The whole batch, INSERT lines included, is written to the debug log.
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        ' Returns nothing; a call succeeds by reaching the end with lcEx empty.
        lcEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Returns one page of e-form rows for a property, tenant, working status and program.
    ''' </summary>
    Public Function GetEformList(ByVal poPar As GetEformListPar) As List(Of RSP_BP_GET_EFORM_LIST_DTO)
        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of RSP_BP_GET_EFORM_LIST_DTO)
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection

        lcCon = lcDb.GetConnection("")

        Try

            ' Page number and rows per page at {4} and {5} are not quoted, so they are sent as
            ' numeric literals in their ToString form.
            lcQuery = String.Format("EXECUTE RSP_BP_GET_EFORM_LIST 
                       '{0}'
                      ,'{1}'
                      ,'{2}'
                      ,'{3}'
                      ,{4}
                      ,{5}",
                SqlStr(poPar.CPROPERTY_ID),
                SqlStr(poPar.CTENANT_ID),
                SqlStr(poPar.CWORKING_STATUS),
                SqlStr(poPar.CPROGRAM_ID),
                SqlStr(poPar.IPAGE_NO),
                SqlStr(poPar.IROW_PER_PAGE)
                )

            ' Uses the single-argument overload, so the statement does not run on lcCon; the
            ' connection obtained above is only closed and disposed in Finally.
            lcRtn = lcDb.SqlExecObjectQuery(Of RSP_BP_GET_EFORM_LIST_DTO)(lcQuery)

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn
    End Function

    ''' <summary>
    ''' Returns the detail rows of one e-form identified by property, transaction code, reference
    ''' date and reference number.
    ''' </summary>
    Public Function GetEformDetail(ByVal poPar As GetEformDetailPar) As List(Of RSP_BP_GET_EFORM_DETAIL_DTO)
        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of RSP_BP_GET_EFORM_DETAIL_DTO)
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection

        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_BP_GET_EFORM_DETAIL 
   '{0}'
  ,'{1}'
  ,'{2}'
  ,'{3}'",
                SqlStr(poPar.CPROPERTY_ID),
                SqlStr(poPar.CTRANSACTION_CODE),
                SqlStr(poPar.CREFERENCE_DATE),
                SqlStr(poPar.CREFERENCE_NO)
                )

            lcRtn = lcDb.SqlExecObjectQuery(Of RSP_BP_GET_EFORM_DETAIL_DTO)(lcQuery)

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn
    End Function

    ''' <summary>
    ''' Private, so it can be called only from inside this class; passes a new working status and
    ''' CUSER_ID for one e-form to RSP_BP_CHANGES_EFORM_WORKING_STATUS.
    ''' </summary>
    Private Sub ChangesEformWorkingStatus(ByVal poPar As ChangesEformWorkingStatusPar)
        Dim lcEx As New R_Exception
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection

        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_BP_CHANGES_EFORM_WORKING_STATUS 
   '{0}'
  ,'{1}'
  ,'{2}'
  ,'{3}'
  ,'{4}'
  ,'{5}'",
                SqlStr(poPar.CPROPERTY_ID),
                SqlStr(poPar.CTRANSACTION_CODE),
                SqlStr(poPar.CREFERENCE_DATE),
                SqlStr(poPar.CREFERENCE_NO),
                SqlStr(poPar.CWORKING_STATUS),
                SqlStr(poPar.CUSER_ID)
                )

            ' There is no R_SP_Init_Exception and R_SP_Get_Exception pair here, so only exceptions
            ' thrown by SqlExecNonQuery itself are collected.
            lcDb.SqlExecNonQuery(lcQuery)


            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Returns the e-form admin rows for a user, language and form QR code, also collecting errors
    ''' recorded on the connection.
    ''' </summary>
    Public Function GetEformAdmin(ByVal poPar As GetEformAdminPar) As List(Of RSP_BP_GET_EFORM_ADMIN_DTO)
        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of RSP_BP_GET_EFORM_ADMIN_DTO)
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection
        Dim lcError As New RSP_BP_GET_EFORM_ADMINResources.Resources_Dummy_Class()

        Try
            ' Unlike most methods, the connection is obtained inside the Try, so a failure to get
            ' it is logged and collected instead of escaping directly.
            lcCon = lcDb.GetConnection()

            R_BackEnd.R_ExternalException.R_SP_Init_Exception(lcCon)

            lcQuery = String.Format("EXECUTE RSP_BP_GET_EFORM_ADMIN 
                          '{0}'
                         ,'{1}'
                         ,'{2}'
                         ,'{3}'",
                    SqlStr(poPar.CPROPERTY_ID),
                    SqlStr(poPar.CUSER_LOGIN_ID),
                    SqlStr(poPar.CLANGUAGE_ID),
                    SqlStr(poPar.CFORM_QR_CODE)
                  )

            Try
                ' If this throws, lcRtn stays unassigned and the method ends by raising the
                ' collected error instead of returning.
                lcRtn = lcDb.SqlExecObjectQuery(Of RSP_BP_GET_EFORM_ADMIN_DTO)(lcQuery, lcCon, False)
            Catch ex As Exception
                lcEx.Add(ex)
            End Try

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

            ' This is read after the log line, so the query is logged even when the procedure
            ' recorded an error.
            lcEx.Add(R_BackEnd.R_ExternalException.R_SP_Get_Exception(lcCon))


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn
    End Function


    ''' <summary>
    ''' Records one completed e-form work item with approval notes; ISEQ_NO at {6} and IQTY at {8}
    ''' are sent as unquoted numeric arguments.
    ''' </summary>
    Public Sub SubmitCompletedEform(ByVal poPar As SubmitCompletedEformPar)
        Dim lcEx As New R_Exception
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection

        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_BP_SUBMIT_COMPLETED_EFORM 
   '{0}'
  ,'{1}'
  ,'{2}'
  ,'{3}'
  ,'{4}'
  ,'{5}'
  ,{6}
  ,'{7}'
  ,{8}
  ,'{9}'",
                SqlStr(poPar.CPROPERTY_ID),
                SqlStr(poPar.CUSER_LOGIN_ID),
                SqlStr(poPar.CLANGUAGE_ID),
                SqlStr(poPar.CTRANSACTION_CODE),
                SqlStr(poPar.CREFERENCE_DATE),
                SqlStr(poPar.CREFERENCE_NO),
                SqlStr(poPar.ISEQ_NO),
                SqlStr(poPar.CWORK_ITEM_LIST),
                SqlStr(poPar.IQTY),
                SqlStr(poPar.CUSER_APPR_NOTES)
                )

            ' This is the single-argument overload, so the statement does not run on lcCon, and
            ' only thrown exceptions are collected.
            lcDb.SqlExecNonQuery(lcQuery)


            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Passes the transaction status, reject reason and approval notes for one e-form to
    ''' RSP_BP_APPROVE_EFORM_PROCESS, with all nine arguments quoted.
    ''' </summary>
    Public Sub ApproveEformProcess(ByVal poPar As ApproveEformProcessPar)
        Dim lcEx As New R_Exception
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection

        lcCon = lcDb.GetConnection()

        Try
            R_BackEnd.R_ExternalException.R_SP_Init_Exception(lcCon)

            lcQuery = String.Format("EXECUTE RSP_BP_APPROVE_EFORM_PROCESS 
   '{0}'
  ,'{1}'
  ,'{2}'
  ,'{3}'
  ,'{4}'
  ,'{5}'
  ,'{6}'
  ,'{7}'
  ,'{8}'",
                SqlStr(poPar.CPROPERTY_ID),
                SqlStr(poPar.CUSER_LOGIN_ID),
                SqlStr(poPar.CLANGUAGE_ID),
                SqlStr(poPar.CTRANSACTION_CODE),
                SqlStr(poPar.CREFERENCE_DATE),
                SqlStr(poPar.CREFERENCE_NO),
                SqlStr(poPar.CTRANSACTION_STATUS),
                SqlStr(poPar.CREJECT_REASON),
                SqlStr(poPar.CUSER_APPR_NOTES)
                )

            Try
                lcDb.SqlExecNonQuery(lcQuery, lcCon, False)
            Catch ex As Exception
                lcEx.Add(ex)
            End Try

            ' Collected after the inner Try, so an error recorded on the connection is captured
            ' whether or not SqlExecNonQuery threw.
            lcEx.Add(R_BackEnd.R_ExternalException.R_SP_Get_Exception(lcCon))

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If

        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                ' The outer exception is written at Debug level here.
                Logger.Log.Debug(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Looks up an admin by property, admin ID and a locally hashed password, so only the hash
    ''' reaches the database; returns the first row, or Nothing when no row comes back.
    ''' </summary>
    Public Function AdminLogin(ByVal poParam As AdminLoginPar) As RSP_BP_ADMIN_LOGIN_DTO
        Dim lcEx As New R_Exception
        Dim lcRtn As RSP_BP_ADMIN_LOGIN_DTO
        Dim lcDb As New R_Db()
        Dim lcCon As Common.DbConnection
        Dim lcError As New RSP_BP_ADMIN_LOGINResources.Resources_Dummy_Class
        Dim lcPassword As String
        Dim lcQuery As String

        Dim lcResult As List(Of RSP_BP_ADMIN_LOGIN_DTO)
        lcPassword = ""
        Try
            lcCon = lcDb.GetConnection()

            With poParam

                R_BackEnd.R_ExternalException.R_SP_Init_Exception(lcCon)
                ' The admin ID is lowercased before hashing, so ADMIN and admin with the same
                ' password give the same hash, while the ID sent in the query keeps its original
                ' case.
                lcPassword = R_Common.R_Utility.HashPassword(.CPASSWORD, .CADMIN_ID.ToLower())
                lcQuery = String.Format("exec RSP_BP_ADMIN_LOGIN '{0}','{1}','{2}'",
                      SqlStr(.CPROPERTY_ID), SqlStr(.CADMIN_ID), SqlStr(lcPassword))
                Try
                    ' Runs on lcCon, the connection R_SP_Init_Exception prepared, so the paired
                    ' R_SP_Get_Exception below can see what the procedure recorded.
                    lcResult = lcDb.SqlExecObjectQuery(Of RSP_BP_ADMIN_LOGIN_DTO)(lcQuery, lcCon, False)
                    If lcResult IsNot Nothing Then
                        ' FirstOrDefault yields Nothing for an empty result, and a null list also
                        ' leaves lcRtn as Nothing.
                        lcRtn = lcResult.FirstOrDefault()
                    End If
                Catch ex As Exception
                    lcEx.Add(ex)
                End Try

                ' Any error recorded by the procedure is collected here, so in that case the
                ' caller gets an exception rather than a return value.
                lcEx.Add(R_BackEnd.R_ExternalException.R_SP_Get_Exception(lcCon))

                If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                    ' The statement is rebuilt for logging with *** in place of the hash, so the
                    ' password hash never reaches the log.
                    Logger.Log.Debug(String.Format("exec RSP_BP_ADMIN_LOGIN '{0}','{1}','***'",
                      SqlStr(.CPROPERTY_ID), SqlStr(.CADMIN_ID)))
                End If


            End With


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If


        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn
    End Function
    ''' <summary>
    ''' Changes an admin password through RSP_BP_ADMIN_CHANGE_PWD; unlike AdminLogin, the old and
    ''' new passwords are passed as received, with no hashing in this method.
    ''' </summary>
    Public Sub ChangeAdminPassword(ByVal poPar As ChangeAdminPasswordPar)
        Dim lcEx As New R_Exception
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection

        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_BP_ADMIN_CHANGE_PWD 
   '{0}'
  ,'{1}'
  ,'{2}'
  ,'{3}'
  ,'{4}'",
                SqlStr(poPar.CCHANGE_TYPE),
                SqlStr(poPar.CPROPERTY_ID),
                SqlStr(poPar.CADMIN_ID),
                SqlStr(poPar.COLD_PASSWORD),
                SqlStr(poPar.CNEW_PASSWORD)
                )

            ' This is the single-argument overload, so the statement runs outside lcCon and has no
            ' capture of procedure errors.
            lcDb.SqlExecNonQuery(lcQuery)


            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                ' Only the change type, property and admin ID are logged; both password slots are
                ' masked as ***.
                Logger.Log.Debug(String.Format("EXECUTE RSP_BP_ADMIN_CHANGE_PWD '{0}','{1}','{2}','***','***'",
                    SqlStr(poPar.CCHANGE_TYPE),
                    SqlStr(poPar.CPROPERTY_ID),
                    SqlStr(poPar.CADMIN_ID)))
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Returns CCODE and CNAME pairs for one fixed code group and takes no input.
    ''' </summary>
    Public Function GetOvertimeFor() As List(Of GET_OVERTIME_FOR_DTO)
        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of GET_OVERTIME_FOR_DTO)
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection

        lcCon = lcDb.GetConnection()

        Try

            ' The code group, the language 'EN' and the two trailing arguments are literals in the
            ' query, so no caller value reaches it.
            lcQuery = "SELECT CCODE, CNAME FROM RFT_GET_GSB_CODE_INFO ('_BP_OVERTIME_FOR', 'EN', 1, 1) "

            lcRtn = lcDb.SqlExecObjectQuery(Of GET_OVERTIME_FOR_DTO)(lcQuery)

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn
    End Function

    ''' <summary>
    ''' Returns tenant unit rows from RSP_BP_GET_TENANT_UNIT for a property, tenant and language.
    ''' </summary>
    Public Function GetUnitType(ByVal poPar As GetUnitTypePar) As List(Of RSP_BP_GET_TENANT_UNIT_DTO)
        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of RSP_BP_GET_TENANT_UNIT_DTO)
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection


        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_BP_GET_TENANT_UNIT 
                         '{0}'
                        ,'{1}'
                        ,'{2}'",
                SqlStr(poPar.CPROPERTY_ID),
                SqlStr(poPar.CTENANT_ID),
                SqlStr(poPar.CLANGUAGE_ID)
                  )

            lcRtn = lcDb.SqlExecObjectQuery(Of RSP_BP_GET_TENANT_UNIT_DTO)(lcQuery)

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn
    End Function

    ''' <summary>
    ''' Returns the internal URL rows for a property; CPROPERTY_ID is the only input.
    ''' </summary>
    Public Function GetInternalURL(ByVal poPar As GetInternalURLPar) As List(Of RSP_BP_GET_PROPERTY_INTERNAL_URL_DTO)
        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of RSP_BP_GET_PROPERTY_INTERNAL_URL_DTO)
        Dim lcDb As New R_Db()
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection

        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_BP_GET_PROPERTY_INTERNAL_URL 
                         '{0}'", SqlStr(poPar.CPROPERTY_ID)
                  )

            lcRtn = lcDb.SqlExecObjectQuery(Of RSP_BP_GET_PROPERTY_INTERNAL_URL_DTO)(lcQuery)

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn
    End Function

    ''' <summary>
    ''' Returns approver rows for one e-form, keyed by the same four values as GetEformDetail.
    ''' </summary>
    Public Function GetEformApprover(ByVal poPar As GetEformApproverPar) As List(Of RSP_BP_GET_EFORM_APPROVER_DTO)
        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of RSP_BP_GET_EFORM_APPROVER_DTO)
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection


        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_BP_GET_EFORM_APPROVER 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'",
                SqlStr(poPar.CPROPERTY_ID),
                SqlStr(poPar.CTRANSACTION_CODE),
                SqlStr(poPar.CREFERENCE_DATE),
                SqlStr(poPar.CREFERENCE_NO)
                  )

            lcRtn = lcDb.SqlExecObjectQuery(Of RSP_BP_GET_EFORM_APPROVER_DTO)(lcQuery)

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn
    End Function

    ''' <summary>
    ''' Returns the outstanding e-form total rows for a property and user.
    ''' </summary>
    Public Function GetTotalOutstandingForm(ByVal poPar As GetTotalOutstandingFormPar) As List(Of RSP_BP_GET_TOTAL_OUTSTANDING_EFORM_DTO)
        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of RSP_BP_GET_TOTAL_OUTSTANDING_EFORM_DTO)
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection


        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_BP_GET_TOTAL_OUTSTANDING_EFORM 
                         '{0}'
                        ,'{1}'",
                SqlStr(poPar.CPROPERTY_ID),
                SqlStr(poPar.CUSER_ID)
                  )

            lcRtn = lcDb.SqlExecObjectQuery(Of RSP_BP_GET_TOTAL_OUTSTANDING_EFORM_DTO)(lcQuery)

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn
    End Function
    ''' <summary>
    ''' Stores a token ID against a user through RSP_BP_UPDATE_USER_ADD_INFO; no property ID is
    ''' involved.
    ''' </summary>
    Public Sub UpdateUserAddInfo(ByVal poPar As UpdateUserAddInfoPar)
        Dim lcEx As New R_Exception
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection


        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_BP_UPDATE_USER_ADD_INFO  
                         '{0}'
                        ,'{1}'",
                SqlStr(poPar.CUSER_ID),
                SqlStr(poPar.CTOKEN_ID)
                  )

            lcDb.SqlExecNonQuery(lcQuery)


            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Sets the read flag of a transaction for a user; LREAD is quoted, so whatever its ToString
    ''' gives is sent as a string literal.
    ''' </summary>
    Public Sub UpdateReadTransaction(ByVal poPar As UpdateReadTransactionPar)
        Dim lcEx As New R_Exception
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection


        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_BP_UPDATE_READ_TRANSACTION 
                         '{0}'
                        ,'{1}'
                        ,'{2}'
                        ,'{3}'
                        ,'{4}'",
                    SqlStr(poPar.CPROPERTY_ID),
                    SqlStr(poPar.CTRANSACTION_CODE),
                    SqlStr(poPar.CREFERENCE_NO),
                    SqlStr(poPar.LREAD),
                    SqlStr(poPar.CUSER_ID)
                  )

            lcDb.SqlExecNonQuery(lcQuery)


            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Returns a property's client ID and secret key from BPM_PROPERTY, aliased to CCLIENT_ID and
    ''' CSECRET_KEY to match the result type's members.
    ''' </summary>
    Public Function getClientSecret(poParam As getClientSecretDTO) As getClientSecretResultDTO

        Dim lcEx As New R_Exception
        Dim lcDb As New R_Db()
        Dim lcCon As Common.DbConnection
        ' Starts as a new empty instance; if the query throws it keeps that value, but the
        ' collected exception is handed to ThrowExceptionIfErrors before the return.
        Dim lcRtn As New getClientSecretResultDTO
        Dim lcQuery As String
        Dim lcResult As List(Of getClientSecretResultDTO)
        Try
            lcCon = lcDb.GetConnection()

            With poParam

                R_BackEnd.R_ExternalException.R_SP_Init_Exception(lcCon)

                lcQuery = String.Format("select CPROPERTY_ID, CCORE_CLIENT_ID as CCLIENT_ID, CCORE_SECRET_KEY as CSECRET_KEY from BPM_PROPERTY where CPROPERTY_ID = '{0}'", SqlStr(.CPROPERTY_ID))

                Try
                    ' FirstOrDefault replaces the empty instance with Nothing when the property ID
                    ' matches no row, so callers must handle Nothing.
                    lcRtn = lcDb.SqlExecObjectQuery(Of getClientSecretResultDTO)(lcQuery, lcCon, False).FirstOrDefault()
                Catch ex As Exception
                    lcEx.Add(ex)
                End Try

                ' Read after the inner Try, so an error recorded on lcCon is collected even when
                ' the query itself returned.
                lcEx.Add(R_BackEnd.R_ExternalException.R_SP_Get_Exception(lcCon))

                If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                    ' The logged text holds only the query and property ID, not the secret that
                    ' was read.
                    Logger.Log.Debug(lcQuery)
                End If

            End With


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()

        Return lcRtn
    End Function
    ''' <summary>
    ''' Returns the menu approval list for a company and user from RSP_GS_GET_USER_MENU_APPR_LIST.
    ''' </summary>
    Public Function GetUserMenuApprList(poPar As getUserMenuApprListDTO) As List(Of getUserMenuApprListResultDTO)
        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of getUserMenuApprListResultDTO)
        Dim lcDb As New R_Db()
        Dim cmd As Common.DbCommand
        Dim lcQuery As String
        Dim lcCon As Common.DbConnection


        lcCon = lcDb.GetConnection()

        Try

            lcQuery = String.Format("EXECUTE RSP_GS_GET_USER_MENU_APPR_LIST 
                         '{0}'
                        ,'{1}'",
                SqlStr(poPar.CCOMPANY_ID),
                SqlStr(poPar.CUSER_ID)
                  )

            lcRtn = lcDb.SqlExecObjectQuery(Of getUserMenuApprListResultDTO)(lcQuery)

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn

    End Function

    ''' <summary>
    ''' Builds the e-form report rows from a period, report type, e-form and unit scope, tenant,
    ''' seven status flags and a language ID.
    ''' </summary>
    Public Function getEformReport(ByVal poPar As getEformReportListDTO) As List(Of getEformReportListResultDTO)

        Dim lcEx As New R_Exception
        Dim lcRtn As List(Of getEformReportListResultDTO)
        Dim lcQuery As String = ""

        Dim lcDb As New R_Db()
        Dim lcCon As Common.DbConnection

        lcCon = lcDb.GetConnection()

        Try

            With poPar


                ' Text arguments carry the N prefix and are sent as Unicode literals, except
                ' CLANG_ID at {16}; the values at {4}, {6} and {9} to {15} are unquoted and go in
                ' their ToString form, so their order must match the procedure's parameters
                ' exactly.
                lcQuery = String.Format(" EXEC RSP_BPR00100_EFORM_REPORT N'{0}',N'{1}',N'{2}',N'{3}',{4},N'{5}',{6},N'{7}',N'{8}',{9},{10},{11},{12},{13},{14},{15},'{16}'",
                            SqlStr(.CPROPERTY_ID),
                            SqlStr(.CPERIOD_FROM),
                            SqlStr(.CPERIOD_TO),
                            SqlStr(.CREPORT_TYPE),
                            SqlStr(.LALL_EFORM),
                            SqlStr(.CTRANSACTION_CODE),
                            SqlStr(.LALL_UNIT),
                            SqlStr(.CUNIT_ID),
                            SqlStr(.CTENANT_ID),
                            SqlStr(.LDRAFT),
                            SqlStr(.LOPEN),
                            SqlStr(.LINPROGRESS),
                            SqlStr(.LAPPROVED),
                            SqlStr(.LCLOSED),
                            SqlStr(.LREJECTED),
                            SqlStr(.LCANCELLED),
                            SqlStr(.CLANG_ID)
                            )

            End With

            ' Executes after the With block has fully built lcQuery, using the single-argument
            ' overload rather than lcCon.
            lcRtn = lcDb.SqlExecObjectQuery(Of getEformReportListResultDTO)(lcQuery)

            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Debug(lcQuery)
            End If


        Catch ex As Exception
            If ConfigurationManager.AppSettings("USE_LOG").ToString = "1" Then
                Logger.Log.Error(ex)
            End If
            lcEx.Add(ex)

        Finally
            If lcCon IsNot Nothing Then
                If lcCon.State <> ConnectionState.Closed Then
                    lcCon.Close()
                End If
                lcCon.Dispose()
                lcCon = Nothing
            End If

        End Try

        lcEx.ThrowExceptionIfErrors()
        Return lcRtn

    End Function

    ''' <summary>
    ''' Doubles every single quote inside a string so it can sit between quotes in a SQL literal:
    ''' it's becomes it''s. Any non-string, including Nothing, is returned unchanged, and
    ''' String.Format then renders it with its own ToString, with Nothing becoming an empty string.
    ''' </summary>
    Private Shared Function SqlStr(ByVal poValue As Object) As Object
        ' TypeOf for Nothing is False, so null values skip the Replace and cannot throw here.
        If TypeOf poValue Is String Then
            Return CStr(poValue).Replace("'", "''")
        End If
        ' Numbers, Booleans and dates come back as the same object, so their text form depends on
        ' String.Format.
        Return poValue
    End Function
End Class
