' Sends mail through either System.Net.Mail (MailSending) or the late-bound CDO COM object
' (sendMail). Both read SMTP settings that getMailDetails loads into module fields, so
' getMailDetails must run first. Both record the outcome on TA_Mail_Sent_History through
' updateTable. Both also delete the TA_Mail_Content_sts row for the same id in Finally, whatever
' the outcome.
Imports System.IO
Imports System.Net.Mail

Module Mail

    ''' <summary>
    ''' Filled by getMailDetails straight from DataRow values and read by both senders.
    ''' </summary>
    Public TmpACCNAME, TmpSMTPSER, TmpPOP3SER As Object
    Public TmpDOMAIN As String
    Public TmpUserName As Object
    Public TmpPASSWD As String
    Public TmpMAILADDR, tmpSMTPPORT, TmpSMTPSSL As Object
    Public tmpPOP3PORT, tmpPOP3SSL As Object
    Public Const SeperatorColumn As String = "!#%&"
    Public Const SeperatorRow As String = "@$^*"
    Dim objmail
    Private Const cdoAnonymous = 0
    Private Const cdoBasic = 1
    Private Const cdoNTLM = 2
    Private Const cdoSendUsingPickup = 1
    Private Const cdoSendUsingPort = 2

    Public Sub getMailDetails()
        ' Joins each active account to its domain's server settings.
        Dim dt As DataTable = CON.GetDataTable("select TA_ACCNAME,TA_USERNAME,TA_PASSWD,TA_MAILADDR,TMDS_SMTPSER,TMDS_POP3SER,TMDS_PORT,TMDS_SMTPPort, TMDS_POP3_SSL,TMDS_SMTP_SSL,TMDS_POP3Port from TA_MAIL_SETTINGS inner join TA_MAIL_Domain_SETTINGS  on TA_domain_id = TMDS_id where TA_isactive=1", Nothing)
        Dim i As Integer
        ' Every pass reads row 0, so the fields end up holding the first row's values; with no
        ' active rows they keep whatever they held before.
        For i = 0 To dt.Rows.Count - 1
            TmpACCNAME = dt.Rows(0)("TA_ACCNAME")
            TmpSMTPSER = dt.Rows(0)("TMDS_SMTPSER")
            TmpPOP3SER = dt.Rows(0)("TMDS_POP3SER")
            ' TmpDOMAIN takes the mail address column, and both senders use it as the sender
            ' address and the SMTP login name.
            TmpDOMAIN = dt.Rows(0)("TA_MAILADDR")
            TmpUserName = dt.Rows(0)("TA_USERNAME")
            TmpPASSWD = dt.Rows(0)("TA_PASSWD")
            TmpMAILADDR = dt.Rows(0)("TA_MAILADDR")
            TmpSMTPSSL = dt.Rows(0)("TMDS_SMTP_SSL")
            tmpPOP3PORT = dt.Rows(0)("TMDS_POP3Port")
            tmpPOP3SSL = dt.Rows(0)("TMDS_POP3_SSL")
            tmpSMTPPORT = dt.Rows(0)("TMDS_SMTPPort")
        Next

    End Sub
    Public Function MailSending(ByVal id As Integer, ByVal SendToSubject As String, ByVal SendToMessage As String, ByVal SendToMailId As String, Optional ByVal AttachedFile As String = "", Optional ByVal DontShowSendMessage As Boolean = True, Optional ByVal _
                         SendAsSystem As Integer = 0) As Boolean
        Dim client As SmtpClient
        Try
            Using message As New MailMessage()
                client = New SmtpClient(TmpSMTPSER, tmpSMTPPORT)
                message.From = New MailAddress(TmpDOMAIN)
                ' Line breaks are stripped before validation so a value stored with a trailing
                ' CRLF can still pass the pattern.
                SendToMailId = Replace(SendToMailId, vbCrLf, "")
                If (Not IsValidEmail(SendToMailId)) Then
                    updateTable(id, "Failed", "Not a valid Email Address")
                    ErrorHandler.WriteErrorLog("Not a valid Email Address" & vbCrLf & "id = " & id, False, "Mail", "MailSending", False, "")
                    ' Exit Function returns False; the Finally block still runs, so the content
                    ' row is deleted even for a bad address.
                    Exit Function
                End If
                message.[To].Add(Trim(SendToMailId))
                message.Subject = SendToSubject
                message.Body = SendToMessage
                Dim tempFiles As String()
                ' AttachedFile is a comma-separated path list; paths that do not exist are skipped
                ' silently, and the empty default splits to one empty path that File.Exists
                ' rejects.
                tempFiles = Split(AttachedFile, ",")
                Dim i As Integer
                For i = 0 To UBound(tempFiles)
                    If (System.IO.File.Exists(tempFiles(i))) Then
                        message.Attachments.Add(New Attachment(tempFiles(i)))
                    End If
                Next
                client.Port = tmpSMTPPORT
                client.Credentials = New System.Net.NetworkCredential(TmpDOMAIN, TmpPASSWD)
                client.EnableSsl = CInt(TmpSMTPSSL) <> 0
                client.DeliveryMethod = SmtpDeliveryMethod.Network
                client.UseDefaultCredentials = False
                client.Credentials = New System.Net.NetworkCredential(TmpDOMAIN, TmpPASSWD)
                client.Send(message)
                client.EnableSsl = True
                updateTable(id, "Success")
                For Each atch In message.Attachments
                    atch.Dispose()
                Next
                message.Attachments.Dispose()
            End Using
        Catch ex As Exception
            updateTable(id, "Failed", ex.Message)
            ErrorHandler.WriteErrorLog(ex.StackTrace & vbCrLf & "id = " & id, True, "Mail", "MailSending", False, "")
            Return False
        Finally
            If Not client Is Nothing Then client.Dispose()
            client = Nothing
            ' Runs on success, failure and the early exit alike, so the TA_Mail_Content_sts row
            ' for this id is removed whatever the send status.
            CON.ExecuteQry("delete from TA_Mail_Content_sts where TMCS_HIS_ID= " & id & "", True, Nothing, 30000)
        End Try
        Return True
    End Function
    Public Function sendMail(ByVal id As Integer, ByVal SendToSubject As String, ByVal SendToMessage As String, ByVal SendToMailId As String, Optional ByVal AttachedFile As String = "", Optional ByVal DontShowSendMessage As Boolean = True, Optional ByVal _
           SendAsSystem As Integer = 0) As Boolean
        Try
            Dim M As String

            If IsValidEmail(SendToMailId) = False Then
                Throw New Exception("invalid ""to"" mailid")
            End If

            If IsValidEmail(TmpMAILADDR) = False Then
                Throw New Exception("invalid ""from"" mailid")
            End If

            objmail = CreateObject("CDO.Message")

            ' If any of these settings is empty, nothing is sent and no status is written, yet the
            ' function returns False and Finally still deletes the content row.
            If Len(TmpACCNAME) > 0 And Len(TmpSMTPSER) > 0 And Len(TmpPOP3SER) > 0 And Len(TmpDOMAIN) > 0 And Len(TmpUserName) > 0 And Len(TmpPASSWD) > 0 And Len(TmpMAILADDR) > 0 Then
                ' Port 0 falls back to 25, and the shared field keeps the new value for later
                ' calls.
                If tmpSMTPPORT = 0 Then tmpSMTPPORT = 25
                With objmail
                    .BodyPart.Charset = "utf-8"

                    .Subject = SendToSubject
                    ' Builds a display-name sender, e.g. account name Support and address M give
                    ' "Support" <M>.
                    .From = """" & TmpACCNAME & """ " & "<" & TmpMAILADDR & ">"
                    .To = SendToMailId
                    .TextBody = SendToMessage
                    If Trim(AttachedFile) <> "" Then
                        ' Here the whole AttachedFile string is one path; the MIME subtype comes
                        ' from its extension, e.g. report.pdf gives application/pdf.
                        AddAttachment(objmail, AttachedFile, Path.GetFileName(AttachedFile), "application/" & Path.GetExtension(AttachedFile).TrimStart("."c))
                    End If

                    ' Deliver to the SMTP server over the network.
                    .Configuration.Fields.item("http://schemas.microsoft.com/cdo/configuration/sendusing") = cdoSendUsingPort

                    ' SMTP server
                    .Configuration.Fields.item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = TmpSMTPSER

                    ' Use SMTP Authentication
                    .Configuration.Fields.item("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate") = cdoBasic

                    ' Specify the account username
                    .Configuration.Fields.item("http://schemas.microsoft.com/cdo/configuration/sendusername") = TmpDOMAIN

                    ' Specify your PASSWORD
                    .Configuration.Fields.item("http://schemas.microsoft.com/cdo/configuration/sendpassword") = Trim(TmpPASSWD)

                    ' SMTP server port
                    .Configuration.Fields.item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = CInt(tmpSMTPPORT)

                    ' Use SSL for the connection (False or True)
                    .Configuration.Fields.item("http://schemas.microsoft.com/cdo/configuration/smtpusessl") = CBool(TmpSMTPSSL)

                    ' Connection Timeout in seconds (the maximum time CDO will try to establish a connection to the SMTP server)
                    .Configuration.Fields.item("http://schemas.microsoft.com/cdo/configuration/smtpconnectiontimeout") = 60

                    ' Commits the configuration fields set above so the send uses them.
                    .Configuration.Fields.UpDate()

                    ' Send the message
                    .send()

                    updateTable(id, "Success")

                    ' Assigning the function name sets the return value; paths that never reach
                    ' this line return False.
                    sendMail = True
                    If Not DontShowSendMessage Then
                        M = "Subject :-" & SendToSubject & vbCrLf
                        M = M & "To :-" & SendToMailId & vbCrLf
                        M = M & "****Send Successfully****"
                    End If
                End With
            End If
        Catch ex As Exception
            ' Any failure, including the validation exceptions thrown above, marks the history row
            ' Failed with the message text and logs it; the function then returns False.
            updateTable(id, "Failed", ex.Message)
            ErrorHandler.WriteErrorLog("id = " & id & vbCrLf & ex.Message, True, "Mail", "sendMail", False, "")
        Finally
            objmail = Nothing
            CON.ExecuteQry("delete from TA_Mail_Content_sts where TMCS_HIS_ID= " & id & "", True, Nothing, 30000)
        End Try
    End Function

    ''' <summary>
    ''' Single quotes in status and error text are doubled so an apostrophe in an exception message
    ''' cannot end the SQL string literal; id is inserted as is.
    ''' </summary>
    Public Sub updateTable(ByVal id As String, ByVal status As String, Optional ByVal errorDescription As String = "")
        CON.ExecuteQry("UPDATE TA_Mail_Sent_History SET TMSH_status = '" & Replace(status, "'", "''") & "',TMSH_error_desc='" & Replace(errorDescription, "'", "''") & "' where TMSH_id=" & id & "", True, Nothing, 30000)
    End Sub
    ''' <summary>
    ''' Attaches the file at Source to a late-bound CDO message as a base64 body part and returns
    ''' that part. If any step fails it logs and returns Nothing, and the message is then sent
    ''' without the file.
    ''' </summary>
    Public Function AddAttachment(ByVal Message, ByVal Source, ByVal FileName, ByVal MimeType)
        Try
            Dim BP, Stream, objOutstrm
            BP = Message.Attachments.Add
            'BP is a CDO BodyPart
            BP.ContentMediaType = MimeType & "; Name = """ & FileName & """"
            BP.ContentTransferEncoding = "base64"
            BP.Fields("urn:schemas:mailheader:content-disposition").Value = "attachment; FileName = """ & FileName & """"
            ' Headers must be committed before the decoded content stream is opened.
            BP.Fields.UpDate
            Stream = CreateObject("ADODB.Stream")
            Stream.Open
            ' Type 1 opens the ADODB stream in binary mode so the file bytes are copied unchanged.
            Stream.Type = 1
            Stream.LoadFromFile(Source)
            objOutstrm = BP.GetDecodedContentStream


            Stream.CopyTo(objOutstrm)
            ' Flushing writes the bytes into the body part, which CDO encodes as base64 when the
            ' message is built.
            objOutstrm.Flush
            Stream.Close
            AddAttachment = BP
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "Mail", "AddAttachment", False, "")
        End Try

    End Function
End Module
