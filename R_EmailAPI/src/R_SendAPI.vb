' Delivers queued emails from the GST_EMAIL_OUTBOX table through the SendGrid API and then removes
' each delivered row together with its GST_EMAIL_ATTACHMENT and GST_EMAIL_EMBEDDED rows. R_SendAll
' reads the queue, priority rows first, and passes each id to R_SendById. R_SendById rereads that
' row, deletes it unsent if it has expired or is stale and inactive, and skips it if another run
' holds it. Otherwise it claims the row, loads its attachments, validates it, calls SendMail and
' deletes the rows. On any error the row is reset to status '00' with LFLAG_ERROR set and the
' first error text stored, so a later run can retry it. Each method gathers its errors in an
' R_Exception and throws them only after logging its end.
Imports R_Common
Imports R_BackEnd
Imports SendGrid
Imports SendGrid.Helpers.Mail
Imports System.Configuration
Imports System.Net
''' <summary>
''' The SendGrid API key comes from the public constructor; the private parameterless constructor
''' blocks creating an instance without a key.
''' </summary>
Public Class R_SendAPI
    ''' <summary>
    ''' Name of the appSettings entry that supplies the default email category.
    ''' </summary>
    Private Const C_APP_NAME = "APP_NAME"
    ''' <summary>
    ''' Cached category; a blank value makes the getter resolve it again on the next read.
    ''' </summary>
    Private _EmailCategory As String
    Private _EmailAPIKey As String

    ''' <summary>
    ''' Resolved lazily: an explicit value wins, then the APP_NAME appSetting, then the literal
    ''' "R_EmailAPI". SendMail adds the trimmed result as the SendGrid category on every message.
    ''' </summary>
    Public Property EmailCategory As String
        Get
            If String.IsNullOrWhiteSpace(_EmailCategory) Then
                ' A failure while reading configuration is swallowed so that the fallback below
                ' still applies.
                Try
                    _EmailCategory = ConfigurationManager.AppSettings(C_APP_NAME)
                Catch ex As Exception
                End Try

                If String.IsNullOrWhiteSpace(_EmailCategory) Then
                    _EmailCategory = "R_EmailAPI"
                End If
            End If

            Return _EmailCategory
        End Get
        Set(ByVal value As String)
            _EmailCategory = value
        End Set
    End Property

    Public Sub New(pcEmailAPIKey As String)
        _EmailAPIKey = pcEmailAPIKey
    End Sub
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Doubles single quotes so a value can be placed inside a quoted SQL literal, turning O'Neil
    ''' into O''Neil; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(pcValue As String) As String
        Return If(pcValue, "").Replace("'", "''")
    End Function
    Public Sub R_SendAll(Optional llJustPriority As Boolean = False)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()

        Logger.Log.Info("Start function R_SendAll")

        Try
            Dim lcQuery As String
            Dim loEmailList As List(Of EmailDTO)

            Logger.Log.Debug("Get Email from Db")
            ' The nolock read can see rows that another run is about to claim; this is tolerated
            ' because R_SendById rereads and claims each row before sending.
            lcQuery = "Select * from GST_EMAIL_OUTBOX (nolock) "

            If llJustPriority Then
                lcQuery = lcQuery & " where LFLAG_PRIORITY=1 "
            End If

            ' Priority rows come first, then CSTATUS in ascending order, so '00' rows are handled
            ' before '01' rows.
            lcQuery = lcQuery & " order by LFLAG_PRIORITY desc, CSTATUS "

            loEmailList = loDb.SqlExecObjectQuery(Of EmailDTO)(lcQuery)
            For Each loEmail In loEmailList
                ' A failure on one email is logged only at debug level and the loop moves on;
                ' R_SendById has already recorded the error on that row.
                Try
                    Logger.Log.Info("call R_SendById(" & Trim(loEmail.CEMAIL_SUBJECT) & " id:" & loEmail.CEMAIL_ID.ToString.Trim & ")")
                    R_SendById(loEmail.CEMAIL_ID)
                Catch ex As Exception
                    Logger.Log.Debug("Start Error, but next record")
                    Logger.Log.Debug(ex)
                    Logger.Log.Debug("End Error, but next record")
                End Try
            Next
        Catch ex As Exception
            ' Only a failure of the queue query itself reaches loEx, and it is thrown after the
            ' end of the function is logged.
            loEx.Add(ex)
            Logger.Log.Error(ex)
        End Try
        Logger.Log.Info("End function R_SendAll")
        loEx.ThrowExceptionIfErrors()
    End Sub
    Public Sub R_SendById(pcId As String)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As System.Data.Common.DbConnection

        Logger.Log.Info("Start function R_SendById")

        Try
            Dim lcQuery As String

            Logger.Log.Debug("Get Email header from db")
            ' One connection serves the header read, the claim, the attachment reads and the
            ' deletes; the Finally block closes it, including when a GoTo leaves the Try block.
            loConn = loDb.GetConnection("")

            ' CCREATE_DATE is rendered as yyyymmdd text (style 112) so it can be compared as a
            ' string with Now formatted as yyyyMMdd.
            lcQuery = "Select *, CCREATE_DATE=convert(varchar(8), DCREATE_DATE,112) " &
                      "from GST_EMAIL_OUTBOX where CEMAIL_ID={0}"
            Dim loData = loDb.SqlExecObjectQuery(Of EmailDTO)(lcQuery, loConn, False, pcId.Trim()).FirstOrDefault

            ' A missing id records error "001"; the error update at Finally_Command then matches
            ' no row, and the error is thrown to the caller.
            If loData Is Nothing Then
                loEx.Add("001", "Email with Id " & pcId.Trim & " not found")
                GoTo Finally_Command
            End If
            Logger.Log.Debug("Check Valid Date :" & Trim(loData.CVALID_UNTIL))
            ' Both sides are fixed-width yyyyMMdd strings, so string order matches date order. An
            ' expired row skips sending and falls through to Delete_Record.
            If Not String.IsNullOrWhiteSpace(loData.CVALID_UNTIL) AndAlso loData.CVALID_UNTIL < Today.ToString("yyyyMMdd") Then
                ' Do nothing
            Else
                Logger.Log.Debug("Check Active :" & If(loData.LFLAG_ACTIVE, "Active", "Not Active, create(" & loData.CCREATE_DATE.Trim & ")"))
                'Validation Email if not active need check maybe dead and long time
                If (Not loData.LFLAG_ACTIVE) Then
                    ' An inactive row created before today is deleted unsent. One created today is
                    ' left untouched and raises no error.
                    If loData.CCREATE_DATE.Trim < Now.ToString("yyyyMMdd").Trim Then
                        GoTo Delete_Record
                    End If
                    GoTo Finally_Command
                End If
                Logger.Log.Debug("Check status :" & loData.CSTATUS.Trim)
                ' '00' is a fresh row. '01' with today's process date is held by another run and
                ' is skipped, while '01' with an empty or older date is treated as abandoned and
                ' sent again. Any other status is skipped.
                Select Case loData.CSTATUS.Trim
                    Case "00"
                    Case "01"
                        Logger.Log.Debug("Check Process Date :" & Trim(loData.CPROCESS_DATE))
                        If Not String.IsNullOrWhiteSpace(loData.CPROCESS_DATE) Then
                            If loData.CPROCESS_DATE.Trim = Today.ToString("yyyyMMdd") Then
                                Logger.Log.Debug("Not Send, process by others")
                                GoTo Finally_Command
                            End If
                        End If
                    Case Else
                        Logger.Log.Debug("Not Send, process by others")
                        GoTo Finally_Command
                End Select
                Logger.Log.Debug("Set Process Status and Process Date")
                ' Claims the row before sending so a concurrent run on the same day skips it: a run
                ' that read the row before another claimed it today changes no row and skips it. If
                ' sending fails, the error path below resets CSTATUS to '00'.
                lcQuery = "Update GST_EMAIL_OUTBOX Set CSTATUS='01', " &
                          "CPROCESS_DATE='{1}'  " &
                          "where CEMAIL_ID='{0}' and (CSTATUS<>'01' or CPROCESS_DATE is null or CPROCESS_DATE<>'{1}')"

                Dim lcExecQuery = String.Format(lcQuery, SqlText(pcId), Today.ToString("yyyyMMdd"))
                ' Zero affected rows means another run claimed the row between the read above and
                ' this update.
                If loDb.SqlExecNonQuery(lcExecQuery, loConn, False, 0) = 0 Then
                    Logger.Log.Debug("Not Send, process by others")
                    GoTo Finally_Command
                End If
                ' Attachments are loaded only after a successful claim, so skipped rows cost no
                ' extra reads.
                Logger.Log.Debug("Get Email Attachment")
                lcQuery = "Select * from GST_EMAIL_ATTACHMENT where CEMAIL_ID={0}"
                loData.Attachments = loDb.SqlExecObjectQuery(Of EmailAttachmentDTO)(lcQuery, loConn, False, pcId.Trim)
                Logger.Log.Debug("Get Email Embedded")
                lcQuery = "Select * from GST_EMAIL_EMBEDDED where CEMAIL_ID={0}"
                loData.Embeddeds = loDb.SqlExecObjectQuery(Of EmailEmbeddedDTO)(lcQuery, loConn, False, pcId.Trim)
                Logger.Log.Debug("Validation Email")
                ' A validation failure leaves the row claimed until Finally_Command resets it to
                ' '00' with the message, for example "Empty Email To field".
                With loData
                    If String.IsNullOrWhiteSpace(.CEMAIL_FROM) Then
                        loEx.Add("Record", "Empty Email From field")
                        GoTo Finally_Command
                    ElseIf String.IsNullOrWhiteSpace(.CEMAIL_TO) Then
                        loEx.Add("Record", "Empty Email To field")
                        GoTo Finally_Command
                    ElseIf String.IsNullOrWhiteSpace(.CEMAIL_SUBJECT) Then
                        loEx.Add("Record", "Empty Email Subject field")
                        GoTo Finally_Command
                    ElseIf String.IsNullOrWhiteSpace(.CEMAIL_BODY) Then
                        loEx.Add("Record", "Empty Email Body field")
                        GoTo Finally_Command
                    End If
                End With
                ' Send Email
                Logger.Log.Info("SendMail")
                ' SendMail throws on any failure, so the Catch block runs and the delete steps
                ' below are skipped.
                SendMail(loData)
                Logger.Log.Info("SendMail success")
            End If
' Reached after a successful send, for an expired row, or for an inactive row created before
' today. The outbox row is removed first, then its attachment and embedded rows.
Delete_Record:
            Logger.Log.Debug("Delete Email Outbox")
            lcQuery = "delete GST_EMAIL_OUTBOX where CEMAIL_ID='{0}'"
            Dim lcExecQueryDelete = String.Format(lcQuery, SqlText(pcId))
            loDb.SqlExecNonQuery(lcExecQueryDelete, loConn, False, 0)
            Logger.Log.Debug("Delete Email Attachment")
            lcQuery = "delete GST_EMAIL_ATTACHMENT where CEMAIL_ID='{0}'"
            lcExecQueryDelete = String.Format(lcQuery, SqlText(pcId))
            loDb.SqlExecNonQuery(lcExecQueryDelete, loConn, False, 0)
            Logger.Log.Debug("Delete Email Embedded")
            lcQuery = "delete GST_EMAIL_EMBEDDED where CEMAIL_ID='{0}'"
            lcExecQueryDelete = String.Format(lcQuery, SqlText(pcId))
            loDb.SqlExecNonQuery(lcExecQueryDelete, loConn, False, 0)
        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(ex)

        Finally
            ' Runs on normal exit, on exceptions and on GoTo jumps out of the Try block, so the
            ' shared connection is never left open.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
            If loDb IsNot Nothing Then
                loDb = Nothing
            End If
        End Try
' Reached by falling through or by GoTo from the validation and skip branches; loEx is empty for a
' plain skip, so nothing is updated.
Finally_Command:
        ' A fresh R_Db is needed because loDb was cleared in the Finally block. The message stored
        ' is the first collected error's description, quote-escaped by SqlText.
        If loEx.Haserror Then
            Try
                Logger.Log.Debug("Update Status to '00' and set Error Message")
                loDb = New R_Db()
                Dim lcQuery = "Update GST_EMAIL_OUTBOX Set LFLAG_ERROR=1, CSTATUS='00', " &
                              "CERROR_MESSAGE='{1}' where CEMAIL_ID='{0}'"

                Dim lcExecQuery = String.Format(lcQuery, SqlText(pcId), SqlText(loEx.GetErrorList().FirstOrDefault.ErrDescp.Trim))
                loDb.SqlExecNonQuery(lcExecQuery, Nothing, True, 0)
            Catch ex As Exception
                Logger.Log.Debug(ex)
            Finally
                If loDb IsNot Nothing Then
                    loDb = Nothing
                End If
            End Try
        End If
        Logger.Log.Info("End function R_SendById")
        ' Rethrowing lets R_SendAll log the failure before it continues with the next row.
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Builds one SendGrid message from the DTO and sends it synchronously; any failure, including
    ''' a response other than Accepted, is collected and rethrown to R_SendById.
    ''' </summary>
    Private Sub SendMail(poEmailDTO As EmailDTO)
        Dim loEx As New R_Exception
        Dim loClient As SendGridClient
        Dim loMsg As SendGridMessage
        Dim lcSubject As String
        Dim lcEmailBody As String
        Dim loMail As EmailAddress
        Dim loEmailCollection As New List(Of EmailAddress)

        Logger.Log.Debug("Start function SendMail")

        Dim larrSplit As String()
        Dim larrSplit2 As String()

        Try
            Logger.Log.Debug("prepare email client")
            ' The host is read from the SENDGRID_HOST appSetting on each call.
            loClient = New SendGridClient(_EmailAPIKey, ConfigurationManager.AppSettings("SENDGRID_HOST"))

            Logger.Log.Debug("prepare email message")
            loMail = New EmailAddress(poEmailDTO.CEMAIL_FROM.Trim)
            lcSubject = poEmailDTO.CEMAIL_SUBJECT.Trim()
            Logger.Log.Debug("parsing email To")
            ' Splits on ';' when present, otherwise on ','. Each piece is split again on the other
            ' separator, so "a@x;b@x,c@x" yields a@x, then b@x and c@x, which makes three
            ' recipients. Text with neither separator becomes a single address.
            If poEmailDTO.CEMAIL_TO.Contains(";") Then
                larrSplit = poEmailDTO.CEMAIL_TO.Split(";")
            ElseIf poEmailDTO.CEMAIL_TO.Contains(",") Then
                larrSplit = poEmailDTO.CEMAIL_TO.Split(",")
            End If
            If larrSplit IsNot Nothing Then
                For Each lcEmail In larrSplit
                    larrSplit2 = Nothing
                    If lcEmail.Contains(";") Then
                        larrSplit2 = lcEmail.Split(";")
                    ElseIf lcEmail.Contains(",") Then
                        larrSplit2 = lcEmail.Split(",")
                    End If
                    If larrSplit2 IsNot Nothing Then
                        For Each lcEmail2 In larrSplit2
                            loEmailCollection.Add(New EmailAddress(lcEmail2.Trim))
                        Next
                    Else
                        loEmailCollection.Add(New EmailAddress(lcEmail.Trim))
                    End If
                Next
            Else
                loEmailCollection.Add(New EmailAddress(poEmailDTO.CEMAIL_TO.Trim))
            End If

            ' The body is trimmed the same way in both cases; LFLAG_HTML only decides which
            ' content slot receives it below.
            If poEmailDTO.LFLAG_HTML Then
                lcEmailBody = poEmailDTO.CEMAIL_BODY.Trim
            Else
                lcEmailBody = poEmailDTO.CEMAIL_BODY.Trim
            End If
            ' HTML rows send the body as HTML with empty plain text, and other rows send it as
            ' plain text with empty HTML.
            loMsg = MailHelper.CreateSingleEmailToMultipleRecipients(loMail, loEmailCollection, lcSubject, IIf(poEmailDTO.LFLAG_HTML, "", lcEmailBody),
                                                         IIf(poEmailDTO.LFLAG_HTML, lcEmailBody, ""))

            loMsg.AddCategory(EmailCategory.Trim)

            ' CC uses the same two-level ';' and ',' splitting as the To list; a single address
            ' with no separators is passed as a plain string.
            If Not String.IsNullOrWhiteSpace(poEmailDTO.CEMAIL_CC) Then
                Logger.Log.Debug("parsing email CC")
                larrSplit = Nothing
                If poEmailDTO.CEMAIL_CC.Contains(";") Then
                    larrSplit = poEmailDTO.CEMAIL_CC.Split(";")
                ElseIf poEmailDTO.CEMAIL_CC.Contains(",") Then
                    larrSplit = poEmailDTO.CEMAIL_CC.Split(",")
                End If
                If larrSplit IsNot Nothing Then
                    For Each lcEmail In larrSplit
                        larrSplit2 = Nothing
                        If lcEmail.Contains(";") Then
                            larrSplit2 = lcEmail.Split(";")
                        ElseIf lcEmail.Contains(",") Then
                            larrSplit2 = lcEmail.Split(",")
                        End If
                        If larrSplit2 IsNot Nothing Then
                            For Each lcEmail2 In larrSplit2
                                loMsg.AddCc(New EmailAddress(lcEmail2.Trim))
                            Next
                        Else
                            loMsg.AddCc(New EmailAddress(lcEmail.Trim))
                        End If

                    Next
                Else
                    loMsg.AddCc(poEmailDTO.CEMAIL_CC.Trim)
                End If
            End If
            ' BCC follows the same splitting rules as CC.
            If Not String.IsNullOrWhiteSpace(poEmailDTO.CEMAIL_BCC) Then
                Logger.Log.Debug("parsing email BCC")
                larrSplit = Nothing
                If poEmailDTO.CEMAIL_BCC.Contains(";") Then
                    larrSplit = poEmailDTO.CEMAIL_BCC.Split(";")
                ElseIf poEmailDTO.CEMAIL_BCC.Contains(",") Then
                    larrSplit = poEmailDTO.CEMAIL_BCC.Split(",")
                End If
                If larrSplit IsNot Nothing Then
                    For Each lcEmail In larrSplit
                        larrSplit2 = Nothing
                        If lcEmail.Contains(";") Then
                            larrSplit2 = lcEmail.Split(";")
                        ElseIf lcEmail.Contains(",") Then
                            larrSplit2 = lcEmail.Split(",")
                        End If
                        If larrSplit2 IsNot Nothing Then
                            For Each lcEmail2 In larrSplit2
                                loMsg.AddBcc(New EmailAddress(lcEmail2.Trim))
                            Next
                        Else
                            loMsg.AddBcc(New EmailAddress(lcEmail.Trim))
                        End If
                    Next
                Else
                    loMsg.AddBcc(poEmailDTO.CEMAIL_BCC.Trim)
                End If
            End If
            If poEmailDTO.Attachments IsNot Nothing Then
                If poEmailDTO.Attachments.Count > 0 Then
                    Logger.Log.Debug("prepare Attachment")
                    Dim lnTotalAttachment As Integer
                    Dim lnAttachmentNo As Integer
                    Dim lcFileName As String
                    lnTotalAttachment = poEmailDTO.Attachments.Count
                    lnAttachmentNo = 1
                    For Each loAttachment In poEmailDTO.Attachments
                        ' Names each attachment "n of total_" plus the file name and extension.
                        ' For example, the second of three attachments named report with extension
                        ' "pdf" becomes "2 of 3_report.pdf"; an extension that already starts with
                        ' "." gets no extra dot.
                        lcFileName = String.Format("{0} of {1}_", lnAttachmentNo, lnTotalAttachment).Trim + loAttachment.CFILE_NAME.Trim + IIf(loAttachment.CFILE_EXTENSION.StartsWith("."), "", ".") + loAttachment.CFILE_EXTENSION.Trim
                        lnAttachmentNo = lnAttachmentNo + 1
                        ' SendGrid attachments take base64 content, so the stored bytes are
                        ' encoded here.
                        loMsg.AddAttachment(lcFileName, Convert.ToBase64String(loAttachment.OFILE))
                    Next
                End If
            End If
            Logger.Log.Debug("email client send")
            ' Blocks on the asynchronous send with .Result, so this call waits until SendGrid
            ' responds.
            Dim loResponse = loClient.SendEmailAsync(loMsg).Result()
            ' Only 202 Accepted counts as success. Any other status throws with the code and
            ' response body, and that text becomes the error message stored on the outbox row.
            If loResponse.StatusCode = Net.HttpStatusCode.Accepted Then
            Else
                Throw New Exception("Error Code " & loResponse.StatusCode.ToString & " - " & loResponse.Body.ReadAsStringAsync.Result)
            End If
        Catch ex As Exception
            ' The error is collected and rethrown at the end of the method, after the client
            ' reference is cleared and the end is logged.
            loEx.Add(ex)
            Logger.Log.Error(ex)
        Finally
            loClient = Nothing
        End Try
        Logger.Log.Debug("End function SendMail")

        loEx.ThrowExceptionIfErrors()
    End Sub
End Class
