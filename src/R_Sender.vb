' Sends queued outbox emails from the database over SMTP and then removes them from the queue.
' R_SendAll reads the queue and hands each id to R_SendById. R_SendById checks expiry, active flag
' and status, claims the row, loads the SMTP config, attachments and embedded images, validates,
' and calls SendMail. It then deletes the row and its child rows. On failure it writes the first
' error back to the outbox row with status '00' so a later run can retry it. Each method gathers
' errors in an R_Exception and rethrows them only after logging and cleanup.
Imports R_BackEnd
Imports R_Common
Imports System.IO
Imports System.Net.Mail
Imports System.Net
Imports System.Text

Public Class R_Sender

#Region " *** Send *** "
    ''' <summary>
    ''' When llJustPriority is True, only rows with LFLAG_PRIORITY=1 are read. Otherwise priority
    ''' rows come first and rows within each priority are ordered by CSTATUS.
    ''' </summary>
    Sub R_SendAll(Optional ByVal llJustPriority As Boolean = False)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db
        EmailEngineLogger.Log.Info("Start function R_SendAll")
        Try
            EmailEngineLogger.Log.Debug("Get Email from Db")
            Dim lcQuery As String = "Select * from GST_EMAIL_OUTBOX (nolock) "
            If llJustPriority Then
                lcQuery = lcQuery & " where LFLAG_PRIORITY=1 "
            End If
            lcQuery = lcQuery & " order by LFLAG_PRIORITY desc, CSTATUS "
            Dim loTempRecords As List(Of EmailDTO)
            ' The whole queue is loaded before any sending starts. Each row is then looked up
            ' again by id in R_SendById, so its status is re-checked there at send time rather
            ' than trusted from this read.
            loTempRecords = loDb.SqlExecObjectQuery(Of EmailDTO)(lcQuery)
            For Each loTempRecord In loTempRecords
                ' A failure on one email is logged at Debug level and swallowed, so the loop moves
                ' on to the next record. Only a failure of the queue query itself reaches loEx and
                ' is rethrown to the caller.
                Try
                    EmailEngineLogger.Log.Info("call R_SendById(" & loTempRecord.CEMAIL_SUBJECT.Trim() & _
                                               " id:" & loTempRecord.CEMAIL_ID.ToString().Trim() & ")")
                    R_SendById(loTempRecord.CEMAIL_ID)
                Catch ex As Exception
                    EmailEngineLogger.Log.Debug("Start Error, but next record")
                    EmailEngineLogger.Log.Debug(ex)
                    EmailEngineLogger.Log.Debug("End Error, but next record")
                End Try
            Next
        Catch ex As Exception
            loEx.Add(ex)
            EmailEngineLogger.Log.Error(ex)
        Finally
        End Try
        EmailEngineLogger.Log.Info("End function R_SendAll")
        loEx.ThrowExceptionIfErrors()
    End Sub
    Sub R_SendById(ByVal pcId As String)
        Dim loEx As New R_Exception
        Dim loDb As New R_Db
        Dim loEmailConfig As EmailConfigDTO = Nothing
        EmailEngineLogger.Log.Info("Start function R_SendById")
        Dim lcQuery As String
        Dim loConn As Common.DbConnection
        Try
            'Get Email Header
            EmailEngineLogger.Log.Debug("Get Email header from db")
            loConn = loDb.GetConnection("")
            ' CCREATE_DATE is derived with convert style 112, which gives yyyymmdd text. That lets
            ' the active check below compare it as a plain string against today's date.
            lcQuery = "Select *, CCREATE_DATE=convert(varchar(8), DCREATE_DATE,112) " & _
                      "from GST_EMAIL_OUTBOX where CEMAIL_ID={0}"
            Dim loEmailHdr As EmailDTO
            loEmailHdr = loDb.SqlExecObjectQuery(Of EmailDTO)(lcQuery, loConn, False, pcId.Trim()).FirstOrDefault
            ' If the id is not found, error 001 is recorded and Exit Try skips the deletes. The
            ' error update afterwards then matches no row.
            If loEmailHdr Is Nothing Then
                loEx.Add("001", "Email with Id " & pcId.Trim & " not found")
                Exit Try
            End If
            'Confirm if there is valid_until (Expired)
            EmailEngineLogger.Log.Debug("Check Valid Date :" & loEmailHdr.CVALID_UNTIL?.Trim())
            ' An empty CVALID_UNTIL means the email never expires. A yyyyMMdd value earlier than
            ' today makes the empty Then branch fall through to DoDelete, so expired emails are
            ' deleted without being sent. Equal-length yyyyMMdd strings compare in date order, so
            ' the string comparison works.
            If Not String.IsNullOrWhiteSpace(loEmailHdr.CVALID_UNTIL) AndAlso _
                loEmailHdr.CVALID_UNTIL < Today.ToString("yyyyMMdd") Then
            Else
                'Confirm if is not active. if not active. skip
                EmailEngineLogger.Log.Debug("Check Active :" & If(loEmailHdr.LFLAG_ACTIVE, _
                                            "Active", "Not Active, create(" & loEmailHdr.CCREATE_DATE.Trim & ")"))
                ' An inactive row created before today is deleted through DoDelete. An inactive
                ' row created today is left in the queue untouched.
                If loEmailHdr.LFLAG_ACTIVE = False Then
                    If loEmailHdr.CCREATE_DATE.Trim < Now.ToString("yyyyMMdd").Trim Then
                        GoTo DoDelete
                    End If
                    Exit Try
                End If
                'Confirm status, must be 00, or 01 but not by this process today. if by this process, skip
                EmailEngineLogger.Log.Debug("Check status :" & loEmailHdr.CSTATUS.Trim())
                ' Status 00 is unsent and goes on to the claim. Status 01 proceeds only if
                ' CPROCESS_DATE is empty or not today, so a claim left over from an earlier day is
                ' picked up again. Any other status is skipped.
                If loEmailHdr.CSTATUS.Trim = "00" Then
                ElseIf loEmailHdr.CSTATUS.Trim = "01" Then
                    EmailEngineLogger.Log.Debug("Check Process Date :" & loEmailHdr.CPROCESS_DATE.Trim())
                    If Not String.IsNullOrWhiteSpace(loEmailHdr.CPROCESS_DATE) AndAlso _
                       loEmailHdr.CPROCESS_DATE.Trim = Today.ToString("yyyyMMdd") Then
                        EmailEngineLogger.Log.Debug("Not Send, process by others")
                        Exit Try
                    End If
                Else
                    EmailEngineLogger.Log.Debug("Not Send, process by others")
                    Exit Try
                End If
                'set to process by this process
                EmailEngineLogger.Log.Debug("Set Process Status and Process Date")
                ' The row is claimed with status 01 and today's date before sending, so another
                ' run on the same day skips it. A row that another run claimed since it was read
                ' is not changed, and is skipped.
                lcQuery = "Update GST_EMAIL_OUTBOX Set CSTATUS='01', " & _
                          "CPROCESS_DATE='{1}' " & _
                          " where CEMAIL_ID='{0}' and (CSTATUS='00' or " & _
                          "(CSTATUS='01' and coalesce(CPROCESS_DATE,'')<>'{1}'))"
                ' A return of 0 rows means the conditional update found the row already claimed
                ' today, so sending stops here.
                If loDb.SqlExecNonQuery(String.Format(lcQuery, EscapeSql(pcId), Today.ToString("yyyyMMdd")), loConn, False, 0) = 0 Then
                    EmailEngineLogger.Log.Debug("Not Send, process by others")
                    Exit Try
                End If
                'Get config
                EmailEngineLogger.Log.Debug("Get Email Config")
                lcQuery = "Select * from GSM_SMTP_CONFIG where CSMTP_ID={0}"
                loEmailConfig = loDb.SqlExecObjectQuery(Of EmailConfigDTO)(lcQuery, loConn, False, loEmailHdr.CSMTP_ID.Trim).FirstOrDefault
                ' A missing config records error 002. The row stays in the queue, already claimed
                ' as 01, until the error block below resets it to 00.
                If loEmailConfig Is Nothing Then
                    loEx.Add("002", "Config with Id " & loEmailHdr.CSMTP_ID.Trim & " not found")
                    Exit Try
                End If
                'Validate Config
                EmailEngineLogger.Log.Debug("Validation Email Config")
                ' These checks stop at the first empty field. Only that one message is recorded
                ' and stored as CERROR_MESSAGE.
                With loEmailConfig
                    If String.IsNullOrWhiteSpace(.CSMTP_SERVER) Then
                        loEx.Add("Config", "Empty SMTP Server")
                        Exit Try
                    End If
                    If String.IsNullOrWhiteSpace(.CSMTP_PORT) Then
                        loEx.Add("Config", "Empty SMTP Port")
                        Exit Try
                    End If
                    If String.IsNullOrWhiteSpace(.CSMTP_CREDENTIAL_USER) Then
                        loEx.Add("Config", "Empty SMTP Credential User")
                        Exit Try
                    End If
                End With
                'get attachment
                EmailEngineLogger.Log.Debug("Get Email Attachment")
                lcQuery = "Select * from GST_EMAIL_ATTACHMENT where CEMAIL_ID={0}"
                ' Attachments and embedded images are loaded only after the claim succeeds. Both
                ' lists are needed by SendMail, which loops over them.
                loEmailHdr.Attachments = loDb.SqlExecObjectQuery(Of EmailAttachmentDTO)(lcQuery, loConn, False, pcId.Trim)
                'get Embeddeds
                EmailEngineLogger.Log.Debug("Get Email Embedded")
                lcQuery = "Select * from GST_EMAIL_EMBEDDED where CEMAIL_ID={0}"
                loEmailHdr.Embeddeds = loDb.SqlExecObjectQuery(Of EmailEmbeddedDTO)(lcQuery, loConn, False, pcId.Trim)
                'Validate Email send
                EmailEngineLogger.Log.Debug("Validation Email")
                ' Every failed check exits without deleting, so the email stays queued with its
                ' error recorded for a later retry.
                With loEmailHdr
                    If String.IsNullOrWhiteSpace(.CEMAIL_FROM) Then
                        loEx.Add("Record", "Empty Email From field")
                        Exit Try
                    End If
                    If String.IsNullOrWhiteSpace(.CEMAIL_TO) Then
                        loEx.Add("Record", "Empty Email To field")
                        Exit Try
                    End If
                    If String.IsNullOrWhiteSpace(.CEMAIL_SUBJECT) Then
                        loEx.Add("Record", "Empty Email Subject field")
                        Exit Try
                    End If
                    If String.IsNullOrWhiteSpace(.CEMAIL_BODY) Then
                        loEx.Add("Record", "Empty Email Body field")
                        Exit Try
                    End If
                End With
                'send email
                EmailEngineLogger.Log.Info("SendMail")
                ' SendMail rethrows its own collected errors. They land in the Catch below, which
                ' skips the deletes.
                SendMail(loEmailConfig, loEmailHdr)
                EmailEngineLogger.Log.Info("SendMail success")
            End If
' Reached after a successful send, or directly for expired or stale inactive rows. The outbox row
' and its attachment and embedded rows are removed by id.
DoDelete:
            EmailEngineLogger.Log.Debug("Delete Email Outbox")
            lcQuery = "delete GST_EMAIL_OUTBOX where CEMAIL_ID='{0}'"
            loDb.SqlExecNonQuery(String.Format(lcQuery, EscapeSql(pcId)), loConn, False, 0)
            EmailEngineLogger.Log.Debug("Delete Email Attachment")
            lcQuery = "delete GST_EMAIL_ATTACHMENT where CEMAIL_ID='{0}'"
            loDb.SqlExecNonQuery(String.Format(lcQuery, EscapeSql(pcId)), loConn, False, 0)
            EmailEngineLogger.Log.Debug("Delete Email Embedded")
            lcQuery = "delete GST_EMAIL_EMBEDDED where CEMAIL_ID='{0}'"
            loDb.SqlExecNonQuery(String.Format(lcQuery, EscapeSql(pcId)), loConn, False, 0)
        Catch ex As Exception
            loEx.Add(ex)
            EmailEngineLogger.Log.Error(ex)
        Finally
            ' The connection is closed and disposed on every path, including Exit Try and GoTo.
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
        ' The error update uses a fresh R_Db and does not pass the closed connection. It sets
        ' LFLAG_ERROR, puts CSTATUS back to '00' so the row can be claimed again, and stores the
        ' first error's description. A failure here is only logged, so the original errors are
        ' still the ones rethrown.
        If loEx.Haserror Then
            Try
                EmailEngineLogger.Log.Debug("Update Status to '00' and set Error Message")
                loDb = New R_Db()
                lcQuery = "Update GST_EMAIL_OUTBOX Set LFLAG_ERROR=1, " & _
                          "CSTATUS='00', CERROR_MESSAGE='{1}' " & _
                          "where CEMAIL_ID='{0}'"
                loDb.SqlExecNonQuery(String.Format(lcQuery, EscapeSql(pcId), _
                                                   EscapeSql(loEx.GetErrorList().FirstOrDefault.ErrDescp.Trim)), Nothing, True, 0)
            Catch ex As Exception
                EmailEngineLogger.Log.Debug(ex)
            Finally
                If loDb IsNot Nothing Then
                    loDb = Nothing
                End If
            End Try
        End If
        EmailEngineLogger.Log.Info("End function R_SendById")
        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal. For example O'Neil
    ''' becomes O''Neil. A Nothing input returns Nothing, which String.Format writes as an empty
    ''' string.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal pcValue As String) As String
        If pcValue Is Nothing Then
            Return Nothing
        End If
        Return pcValue.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Builds one MailMessage from the outbox record and its child rows and sends it synchronously.
    ''' Any exception is collected and rethrown after both the client and the message are disposed.
    ''' </summary>
    Private Sub SendMail(ByVal poEmailConfig As EmailConfigDTO, ByVal poEmailDTO As EmailDTO)
        Dim loEx As New R_Exception
        EmailEngineLogger.Log.Debug("Start function SendMail")
        Dim loSmtpClient As SmtpClient
        Dim loMail As MailMessage
        Dim lcStr As String
        Dim lcCcAddress As String
        Dim lcBccAddress As String
        Dim lcFilename As String
        Dim laStr() As String = Nothing
        Dim lnIdx As Integer
        Dim lnCnt As Integer
        Try
            EmailEngineLogger.Log.Debug("prepare email client")
            loSmtpClient = New SmtpClient()
            loSmtpClient.Host = poEmailConfig.CSMTP_SERVER.Trim()
            ' A port that is not numeric throws here. The error is caught below and ends up as the
            ' email's error message.
            loSmtpClient.Port = CType(poEmailConfig.CSMTP_PORT.Trim(), Integer)
            loSmtpClient.Credentials = New NetworkCredential(poEmailConfig.CSMTP_CREDENTIAL_USER.Trim(), poEmailConfig.CSMTP_CREDENTIAL_PASSWORD.Trim())
            If poEmailConfig.LSUPPORT_SSL = True Then
                loSmtpClient.EnableSsl = True
            End If
            EmailEngineLogger.Log.Debug("prepare email message")
            loMail = New MailMessage()
            loMail.From = New MailAddress(poEmailDTO.CEMAIL_FROM.Trim)
            ' Replies go back to the sender address.
            loMail.ReplyToList.Add(poEmailDTO.CEMAIL_FROM.Trim)
            loMail.Subject = poEmailDTO.CEMAIL_SUBJECT.Trim
            ' A plain-text body is set only for non-HTML mail. HTML bodies are added later as an
            ' AlternateView so embedded images can be linked to them.
            If poEmailDTO.LFLAG_HTML <> True Then
                loMail.Body = poEmailDTO.CEMAIL_BODY.Trim()
            End If
            EmailEngineLogger.Log.Debug("parsing email To")
            ' A semicolon takes precedence. If the field contains any ';', it is split only on
            ' ';'. Otherwise it is split on ','. With neither separator, the whole trimmed field
            ' is added as one address.
            If poEmailDTO.CEMAIL_TO.Contains(";") Then
                laStr = poEmailDTO.CEMAIL_TO.Split(";"c)
            ElseIf poEmailDTO.CEMAIL_TO.Contains(",") Then
                laStr = poEmailDTO.CEMAIL_TO.Split(","c)
            End If
            If laStr IsNot Nothing Then
                For Each lcStr In laStr
                    loMail.To.Add(lcStr.Trim())
                Next
            Else
                loMail.To.Add(poEmailDTO.CEMAIL_TO.Trim())
            End If
            If Not String.IsNullOrWhiteSpace(poEmailDTO.CEMAIL_CC) Then
                EmailEngineLogger.Log.Debug("parsing email CC")
                ' laStr is reset so the To split is not reused when CC has no separator.
                laStr = Nothing
                If poEmailDTO.CEMAIL_CC.Contains(";") Then
                    laStr = poEmailDTO.CEMAIL_CC.Split(";"c)
                ElseIf poEmailDTO.CEMAIL_CC.Contains(",") Then
                    laStr = poEmailDTO.CEMAIL_CC.Split(","c)
                End If
                If laStr IsNot Nothing Then
                    For Each lcCcAddress In laStr
                        loMail.CC.Add(lcCcAddress.Trim())
                    Next
                Else
                    loMail.CC.Add(poEmailDTO.CEMAIL_CC.Trim())
                End If
            End If
            If Not String.IsNullOrWhiteSpace(poEmailDTO.CEMAIL_BCC) Then
                EmailEngineLogger.Log.Debug("parsing email BCC")
                ' laStr is reset again for the same reason, this time so the CC split is not
                ' reused for BCC.
                laStr = Nothing
                If poEmailDTO.CEMAIL_BCC.Contains(";") Then
                    laStr = poEmailDTO.CEMAIL_BCC.Split(";"c)
                ElseIf poEmailDTO.CEMAIL_BCC.Contains(",") Then
                    laStr = poEmailDTO.CEMAIL_BCC.Split(","c)
                End If
                If laStr IsNot Nothing Then
                    For Each lcBccAddress In laStr
                        loMail.Bcc.Add(lcBccAddress.Trim())
                    Next
                Else
                    loMail.Bcc.Add(poEmailDTO.CEMAIL_BCC.Trim())
                End If
            End If
            If poEmailDTO.LFLAG_HTML = True Then
                EmailEngineLogger.Log.Debug("Set HTML Body")
                loMail.AlternateViews.Clear()
                Dim loAlternateView As AlternateView

                ' The HTML body becomes a UTF-8 text/html view. Each embedded file is attached to
                ' it as a linked resource whose ContentId is its trimmed CFILE_ID, so the HTML can
                ' refer to it as cid:CFILE_ID.
                lcStr = poEmailDTO.CEMAIL_BODY.Trim
                loAlternateView = AlternateView.CreateAlternateViewFromString(lcStr, Encoding.UTF8, "text/html")
                EmailEngineLogger.Log.Debug("Prepare HTML Embedded Body")
                For Each loEmbedded In poEmailDTO.Embeddeds
                    ' The stored bytes are wrapped in a MemoryStream. Disposing the message in
                    ' Finally releases it.
                    Dim loLink As New LinkedResource(New IO.MemoryStream(loEmbedded.OFILE))
                    loLink.ContentId = loEmbedded.CFILE_ID.Trim
                    loLink.TransferEncoding = Net.Mime.TransferEncoding.Base64
                    loLink.ContentType.Name = loLink.ContentId
                    loLink.ContentLink = New Uri("cid:" & loLink.ContentId)
                    loAlternateView.LinkedResources.Add(loLink)
                Next
                loMail.AlternateViews.Add(loAlternateView)
                loMail.IsBodyHtml = True
            End If

            EmailEngineLogger.Log.Debug("prepare Attachment")
            loMail.Attachments.Clear()
            ' lnCnt and lnIdx number the attachments in their file names. For example, two rows
            ' with name report and extension pdf give 1 of 2_report.pdf and 2 of 2_report.pdf.
            lnCnt = poEmailDTO.Attachments.Count
            lnIdx = 1
            For Each loAttachment In poEmailDTO.Attachments
                ' A dot is inserted only when the stored extension does not already start with
                ' one, so both pdf and .pdf produce a single dot.
                lcFilename = String.Format("{0} of {1}_", lnIdx, lnCnt).Trim + _
                             loAttachment.CFILE_NAME.Trim + _
                             IIf(loAttachment.CFILE_EXTENSION.StartsWith("."), "", ".") + _
                             loAttachment.CFILE_EXTENSION.Trim
                lnIdx += 1
                loMail.Attachments.Add(New Attachment(New MemoryStream(loAttachment.OFILE), lcFilename))
            Next
            EmailEngineLogger.Log.Debug("email client send")
            ' Send blocks until the SMTP server accepts or rejects the message. A rejection throws
            ' and is collected in loEx.
            loSmtpClient.Send(loMail)
        Catch ex As Exception
            loEx.Add(ex)
            EmailEngineLogger.Log.Error(ex)
        Finally
            ' Disposing ends the SMTP session with QUIT and releases the message's streams.
            If loSmtpClient IsNot Nothing Then loSmtpClient.Dispose()
            If loMail IsNot Nothing Then loMail.Dispose()
            loSmtpClient = Nothing
        End Try
        EmailEngineLogger.Log.Debug("End function SendMail")
        ' Errors are rethrown here, after the Finally has disposed the client and message, so
        ' R_SendById records them and keeps the row.
        loEx.ThrowExceptionIfErrors()
    End Sub
#End Region

End Class
