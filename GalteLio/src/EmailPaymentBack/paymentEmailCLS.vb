Imports System.Configuration
Imports System.Globalization
Imports System.Net
Imports R_BackEnd
Imports R_Common
Imports GalteLio

Namespace Global.EmailPaymentBack
    ''' <summary>
    ''' Payment e-mails of the facility booking: the payment link and the payment received. Each
    ''' mail is queued as a GST_EMAIL_OUTBOX row and then sent at once with R_SendAPI.R_SendById.
    ''' A mail that cannot be sent now stays in the outbox with its error for a later R_SendAll, so
    ''' only a failure to queue it reaches the caller. The sender is the EMAIL_FROM app setting, and
    ''' the SendGrid key is SENDGRID_API_KEY.
    ''' </summary>
    Public Class paymentEmailCLS
        Private Const C_EMAIL_FROM As String = "EMAIL_FROM"
        Private Const C_SENDGRID_API_KEY As String = "SENDGRID_API_KEY"

        ''' <summary>
        ''' Mails the payment link (CURL_JOKUL) for booking CONLINE_BOOKING_CODE to CMEMBER_ID.
        ''' </summary>
        Public Sub paymentEmail(poParam As paymentEmailDTO)
            Dim loEx As New R_Exception
            Dim lcEmailId As String = Nothing
            Dim lcSubject As String
            Dim lcBody As String

            Try
                Logger.Log.Info("paymentEmail")
                With poParam
                    Dim lcCode As String = Html(.CONLINE_BOOKING_CODE)
                    Dim lcUrl As String = Html(.CURL_JOKUL)
                    Dim lcAmount As String = Html(FormatAmount(.CAMOUNT, .CLANGUAGE_ID))

                    If IsIndonesian(.CLANGUAGE_ID) Then
                        lcSubject = "Pembayaran untuk pemesanan " & .CONLINE_BOOKING_CODE
                        lcBody = "<p>Pelanggan yang terhormat,</p>" &
                                 "<p>Terima kasih atas pemesanan Anda <b>" & lcCode & "</b>. Silakan selesaikan pembayaran sebesar <b>" &
                                 lcAmount & "</b> melalui tautan berikut.</p>" &
                                 "<p><a href=""" & lcUrl & """>" & lcUrl & "</a></p>" &
                                 "<p>Referensi pembayaran: " & Html(.CGUID) & "</p>"
                    Else
                        lcSubject = "Payment for your booking " & .CONLINE_BOOKING_CODE
                        lcBody = "<p>Dear Customer,</p>" &
                                 "<p>Thank you for your booking <b>" & lcCode & "</b>. Please complete the payment of <b>" &
                                 lcAmount & "</b> through the link below.</p>" &
                                 "<p><a href=""" & lcUrl & """>" & lcUrl & "</a></p>" &
                                 "<p>Payment reference: " & Html(.CGUID) & "</p>"
                    End If

                    lcEmailId = QueueEmail(.CMEMBER_ID, lcSubject, lcBody)
                End With
            Catch ex As Exception
                loEx.Add(ex)
                Logger.Log.Error(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            SendQueued(lcEmailId)
            Logger.Log.Info("paymentEmail finish")
        End Sub

        ''' <summary>
        ''' Mails that the payment CGUID (the gateway request id) of CAMOUNT was received. The
        ''' recipient, the customer's name and the booking code come from the booking behind the
        ''' request id, unless CMEMBER_ID and CONLINE_BOOKING_CODE are given.
        ''' </summary>
        Public Sub paymentEmailSuccess(poParam As paymentEmailDTO)
            Dim loEx As New R_Exception
            Dim lcEmailId As String = Nothing
            Dim loBooking As DetailResultDTO
            Dim lcSubject As String
            Dim lcBody As String

            Try
                Logger.Log.Info("paymentEmailSuccess")
                With poParam
                    loBooking = getBookingInfoJokul(New DetailDTO With {.CREQUEST_ID = poParam.CGUID})
                    If loBooking Is Nothing Then
                        loEx.Add("001", "No booking for payment request " & .CGUID)
                        Exit Try
                    End If

                    Dim lcTo As String = If(String.IsNullOrWhiteSpace(.CMEMBER_ID), loBooking.CBOOKING_EMAIL_ADDRESS, .CMEMBER_ID)
                    Dim lcBookingCode As String = If(String.IsNullOrWhiteSpace(.CONLINE_BOOKING_CODE), loBooking.CREF_NO, .CONLINE_BOOKING_CODE)
                    Dim lcCode As String = Html(lcBookingCode)
                    Dim lcAmount As String = Html(FormatAmount(.CAMOUNT, .CLANGUAGE_ID))
                    Dim llNoName As Boolean = String.IsNullOrWhiteSpace(loBooking.CCUSTOMER_NAME)

                    If IsIndonesian(.CLANGUAGE_ID) Then
                        lcSubject = "Pembayaran diterima untuk pemesanan " & lcBookingCode
                        lcBody = "<p>Yth. " & If(llNoName, "Pelanggan", Html(loBooking.CCUSTOMER_NAME)) & ",</p>" &
                                 "<p>Pembayaran Anda sebesar <b>" & lcAmount & "</b> untuk pemesanan <b>" & lcCode &
                                 "</b> telah kami terima.</p>" &
                                 "<p>Referensi pembayaran: " & Html(.CGUID) & "</p>"
                    Else
                        lcSubject = "Payment received for your booking " & lcBookingCode
                        lcBody = "<p>Dear " & If(llNoName, "Customer", Html(loBooking.CCUSTOMER_NAME)) & ",</p>" &
                                 "<p>We have received your payment of <b>" & lcAmount & "</b> for booking <b>" & lcCode & "</b>.</p>" &
                                 "<p>Payment reference: " & Html(.CGUID) & "</p>"
                    End If

                    lcEmailId = QueueEmail(lcTo, lcSubject, lcBody)
                End With
            Catch ex As Exception
                loEx.Add(ex)
                Logger.Log.Error(ex)
            End Try

            loEx.ThrowExceptionIfErrors()

            SendQueued(lcEmailId)
            Logger.Log.Info("paymentEmailSuccess finish")
        End Sub

        ''' <summary>
        ''' Returns the booking behind a gateway request id, or Nothing when there is none.
        ''' </summary>
        Public Function getBookingInfoJokul(poParam As DetailDTO) As DetailResultDTO
            Dim loResult As DetailResultDTO
            Dim loEx As New R_Exception
            Dim lcQuery As String
            Dim loDb As New R_Db()
            Try
                Logger.Log.Info("getBookingInfoJokul")
                lcQuery = "EXEC RSP_BF_GET_BOOKING_INFO_JOKUL {0}"
                Logger.Log.Debug("Execute Query : " & lcQuery & " (" & poParam.CREQUEST_ID & ")")

                loResult = loDb.SqlExecObjectQuery(Of DetailResultDTO)(lcQuery, loDb.GetConnection(""), True, If(poParam.CREQUEST_ID, "")).FirstOrDefault
            Catch ex As Exception
                loEx.Add(ex)
                Logger.Log.Error(ex.Message)
            End Try
            loEx.ThrowExceptionIfErrors()

            Logger.Log.Info("getBookingInfoJokul finish")

            Return loResult
        End Function

        ''' <summary>
        ''' Writes one HTML mail into GST_EMAIL_OUTBOX, waiting ('00'), active and ahead of the
        ''' ordinary mails, and returns its new CEMAIL_ID.
        ''' </summary>
        Private Function QueueEmail(pcTo As String, pcSubject As String, pcBody As String) As String
            Dim loEx As New R_Exception
            Dim lcEmailId As String = Guid.NewGuid().ToString("N").ToUpper()
            Dim loDb As New R_Db()
            Dim loCmd As System.Data.Common.DbCommand
            Try
                loCmd = loDb.GetCommand()
                loCmd.CommandText = "INSERT INTO GST_EMAIL_OUTBOX (CEMAIL_ID, CEMAIL_FROM, CEMAIL_TO, CEMAIL_SUBJECT, CEMAIL_BODY, " &
                    "LFLAG_HTML, LFLAG_ACTIVE, LFLAG_PRIORITY, CSTATUS, CVALID_UNTIL, CPROCESS_DATE, LFLAG_ERROR, CERROR_MESSAGE, DCREATE_DATE) " &
                    "VALUES (@CEMAIL_ID, @CEMAIL_FROM, @CEMAIL_TO, @CEMAIL_SUBJECT, @CEMAIL_BODY, 1, 1, 1, '00', '', '', 0, '', getdate())"
                AddParameter(loDb, loCmd, "@CEMAIL_ID", lcEmailId)
                AddParameter(loDb, loCmd, "@CEMAIL_FROM", If(ConfigurationManager.AppSettings(C_EMAIL_FROM), ""))
                AddParameter(loDb, loCmd, "@CEMAIL_TO", If(pcTo, "").Trim())
                AddParameter(loDb, loCmd, "@CEMAIL_SUBJECT", pcSubject)
                AddParameter(loDb, loCmd, "@CEMAIL_BODY", pcBody)
                Logger.Log.Debug("Queue email " & lcEmailId & " to " & pcTo & ": " & pcSubject)

                loDb.SqlExecNonQuery(loDb.GetConnection(""), loCmd, True)
            Catch ex As Exception
                loEx.Add(ex)
                Logger.Log.Error(ex.Message)
            End Try
            loEx.ThrowExceptionIfErrors()

            Return lcEmailId
        End Function

        Private Shared Sub AddParameter(poDb As R_Db, poCmd As System.Data.Common.DbCommand, pcName As String, pcValue As String)
            Dim loParam As System.Data.Common.DbParameter = poDb.GetParameter()
            loParam.ParameterName = pcName
            loParam.DbType = DbType.String
            loParam.Value = If(pcValue, "")
            poCmd.Parameters.Add(loParam)
        End Sub

        ''' <summary>
        ''' Sends one queued mail. A failure is logged: R_SendById has kept the row with its error.
        ''' </summary>
        Private Sub SendQueued(pcEmailId As String)
            Try
                Dim loSend As New R_EmailAPI.R_SendAPI(If(ConfigurationManager.AppSettings(C_SENDGRID_API_KEY), ""))
                loSend.R_SendById(pcEmailId)
            Catch ex As Exception
                Logger.Log.Error("Email " & pcEmailId & " stays in the outbox: " & ex.Message)
            End Try
        End Sub

        Private Shared Function IsIndonesian(pcLanguageId As String) As Boolean
            Dim lcLanguage As String = If(pcLanguageId, "").Trim().ToLowerInvariant()
            Return lcLanguage.StartsWith("id") OrElse lcLanguage = "ind"
        End Function

        ''' <summary>
        ''' A whole amount with group separators, for example 150000 gives 150,000 (150.000 in
        ''' Indonesian); text that is no number is shown as it is.
        ''' </summary>
        Private Shared Function FormatAmount(pcAmount As String, pcLanguageId As String) As String
            Dim lnAmount As Decimal
            If Not Decimal.TryParse(If(pcAmount, "").Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, lnAmount) Then
                Return If(pcAmount, "")
            End If
            Dim loFormat As New NumberFormatInfo With {
                .NumberGroupSeparator = If(IsIndonesian(pcLanguageId), ".", ","),
                .NumberDecimalSeparator = If(IsIndonesian(pcLanguageId), ",", ".")}
            Return lnAmount.ToString(If(lnAmount = Decimal.Truncate(lnAmount), "N0", "N2"), loFormat)
        End Function

        Private Shared Function Html(pcText As String) As String
            Return WebUtility.HtmlEncode(If(pcText, ""))
        End Function
    End Class
End Namespace
