' Collects, deletes and sends mail for the rest of the program through the Independentsoft POP3,
' IMAP and SMTP clients, reading server, port and credentials from the shared ClassCurrent
' settings. POP3_COLLECT downloads the POP3 mailbox and appends each message whose MessageID is
' not yet in ClassCurrent.MAIL_LIST, the shared working list. DELETE_EMAIL later removes a message
' by MessageID from the server, using POP3 or IMAP according to ClassCurrent.CURRENT_POLL_TYPE.
' Email_Send_Independentsoft builds an HTML message and sends it to each recipient over its own
' SMTP session. All methods log through a shared Logger, so an instance must be constructed before
' any of them runs, and they report failure by returning False rather than throwing.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Independentsoft.Email
Imports Independentsoft.Email.Imap
Imports Independentsoft.Email.Pop3
Imports SelviRex.Modules.Logging

Public Class clsEmail
    ''' <summary>
    ''' Process-wide list shared by every instance of the class; it starts empty.
    ''' </summary>
    Public Shared EMAIL_INBOX_LIST As ArrayList = New ArrayList
    ''' <summary>
    ''' Shared by every instance and assigned only in the constructor, so the logger of the last
    ''' constructed instance is the one every method writes to; it is Nothing until the first
    ''' instance exists.
    ''' </summary>
    Private Shared Logger As Logger

    Public Sub New(LogConf As LogConfig)
        Logger = LogConf.GetLogger()
    End Sub

    ''' <summary>
    ''' Has the shape of a write-log event handler and passes the event's log text to the shared
    ''' Logger at Info level.
    ''' </summary>
    Private Shared Sub OnWriteLog(sender As Object, e As WriteLogEventArgs)
        Logger.Info(e.Log)
    End Sub

    ''' <summary>
    ''' Returns True when the mailbox was read and merged, and False after any error, which is also
    ''' written to the Windows event log. Messages are only read here and are left on the server.
    ''' Example: the server lists 3 messages and one MessageID is already in MAIL_LIST, so 2 are
    ''' appended and the logged count is 2.
    ''' </summary>
    Function POP3_COLLECT() As Boolean
        Try
            Logger.Debug(String.Format("Working on POP3_COLLECT....."))
            Dim Client As New Independentsoft.Email.Pop3.Pop3Client(ClassCurrent.MAIL_SERVER, ClassCurrent.MAIL_PORT)
            Client.ValidateRemoteCertificate = True
            Client.Connect()
            Logger.Debug(String.Format("..connected!"))
            Client.Login(ClassCurrent.MAIL_USER, ClassCurrent.MAIL_USER_PW)
            Dim messageInfoCol = Client.List()

            Dim newMailCount As Integer = 0
            For index = 0 To messageInfoCol.Length - 1
                ' Each message is downloaded in full before the duplicate check, because its
                ' MessageID is read from the downloaded message.
                Dim message As Independentsoft.Email.Mime.Message = Client.GetMessage(messageInfoCol(index).Index)
                Dim flgMailExists As Boolean = False
                ' Linear search over the whole working list for each message; once any entry
                ' matches, the flag stays True.
                For Each mail As Independentsoft.Email.Mime.Message In ClassCurrent.MAIL_LIST
                    If mail.MessageID = message.MessageID Then
                        flgMailExists = True
                    End If
                Next
                If flgMailExists = False Then
                    newMailCount += 1
                    ClassCurrent.MAIL_LIST.Add(message)
                    Logger.Debug(String.Format("Message [{0}] added to working Mail_List", message.Subject))
                End If
            Next
            Logger.Debug(String.Format("{0} messages will be worked..", newMailCount.ToString))
            Client.Disconnect()
            Logger.Debug(String.Format("POP3_COLLECT finished!"))
            Return True
        Catch ex As Exception
            Logger.Error(ex)
            EventLog.WriteEntry("DD EmailProfiler", "Unexpected Error in POP3_COLLECT: " & ex.Message, EventLogEntryType.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the same connect, login and download sequence as POP3_COLLECT but with settings from
    ''' the caller. It shows a message box for each message and one at the end instead of touching
    ''' MAIL_LIST. Each MsgBox blocks until it is dismissed, so this needs an interactive session.
    ''' </summary>
    Function TEST_POP3_COLLECT(MYMAIL_SERVER As String, MYMAIL_PORT As Integer, MYMAIL_USER As String, MYMAIL_USER_PW As String) As Boolean
        Try
            Logger.Debug(String.Format("Working on TEST_POP3_COLLECT..."))

            Dim Client As New Independentsoft.Email.Pop3.Pop3Client(MYMAIL_SERVER, MYMAIL_PORT)
            Client.ValidateRemoteCertificate = True
            Client.Connect()
            Logger.Debug(String.Format("..connected!"))
            Client.Login(MYMAIL_USER, MYMAIL_USER_PW)
            Dim messageInfoCol = Client.List()
            For index = 0 To messageInfoCol.Length - 1
                Dim message As Independentsoft.Email.Mime.Message = Client.GetMessage(messageInfoCol(index).Index)
                MsgBox(String.Format("Message [{0}] added", message.Subject))

            Next
            Client.Disconnect()

            MsgBox(String.Format("TEST_POP3_COLLECT finished!"))
            Return True
        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns an Object holding a Boolean. The result is
    ''' True when the session finished, even if no message matched, and False on an unknown poll
    ''' type or any error.
    ''' </summary>
    Public Function DELETE_EMAIL(msgid As String)
        Try
            ' Any poll type other than "POP" or "IMAP" falls through to False without connecting.
            If ClassCurrent.CURRENT_POLL_TYPE = "POP" Then
                Dim Client As New Independentsoft.Email.Pop3.Pop3Client(ClassCurrent.MAIL_SERVER, ClassCurrent.MAIL_PORT)
                Client.ValidateRemoteCertificate = True
                Client.Connect()
                Client.Login(ClassCurrent.MAIL_USER, ClassCurrent.MAIL_USER_PW)
                Dim messageInfoCol = Client.List()
                For index = 0 To messageInfoCol.Length - 1
                    ' Messages are downloaded one by one to read their MessageID. The loop stops
                    ' at the first match, so only that message is deleted.
                    Dim message As Independentsoft.Email.Mime.Message = Client.GetMessage(messageInfoCol(index).Index)
                    If message.MessageID = msgid Then
                        Client.Delete(messageInfoCol(index).Index)
                        Logger.Info(String.Format("Message [{0}] was deleted!", message.Subject))
                        Exit For
                    End If

                Next
                Client.Disconnect()
                Return True
            ElseIf ClassCurrent.CURRENT_POLL_TYPE = "IMAP" Then
                ' IMAP errors are caught and logged as a warning here, separately from the outer
                ' handler that covers the POP3 path.
                Try
                    Dim client As ImapClient = New ImapClient(ClassCurrent.MAIL_SERVER, ClassCurrent.MAIL_PORT)
                    client.ValidateRemoteCertificate = True
                    client.Connect()
                    client.Login(ClassCurrent.MAIL_USER, ClassCurrent.MAIL_USER_PW)
                    client.SelectFolder("Inbox")
                    ' The envelopes carry the MessageID without downloading bodies, and every
                    ' matching envelope is deleted by its UniqueID, not just the first.
                    Dim envelopeCollection As Envelope() = client.ListMessages()
                    For index = 0 To envelopeCollection.Length - 1
                        If envelopeCollection(index).MessageID = msgid Then
                            client.Delete(envelopeCollection(index).UniqueID)
                        End If
                    Next
                    ' Expunge permanently removes the messages flagged for deletion in the
                    ' selected Inbox.
                    client.Expunge()
                    client.Disconnect()
                    Return True
                Catch ex As Exception
                    Logger.Warn("Error in IMAP Delete: " & ex.Message)
                    Return False
                End Try
            Else
                Return False
            End If
        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sends the same subject, HTML body and optional attachment to each recipient in mailto,
    ''' opening, authenticating and closing a separate SMTP session per recipient. A failing
    ''' recipient is logged and skipped while the rest are still tried. The result, returned as
    ''' Object, is False if any recipient failed and True otherwise.
    ''' </summary>
    Public Function Email_Send_Independentsoft(mailSubject As String,
                                   mailBody As String,
                                   mailto As String,
                                   mailfrom As String,
                                   mailsmtp As String,
                                   mailport As Integer,
                                   mailUser As String,
                                   mailPW As String,
                                   AUTH_TYPE As String,
                                   Optional attment As String = "") As Object

        Dim Recipeintlist() As String
        Try
            Logger.Debug("in Email_Send_Independentsoft..")
            ' Each entry is handled as its own recipient; the empty entries of a trailing or doubled
            ' ";" are dropped. For example, "a@x;b@y;" gives two entries.
            If mailto.Contains(";") Then
                Recipeintlist = mailto.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Else

                ' Without a ";" the whole string is one recipient, and ReDim on the unassigned
                ' array creates a one-element array. An empty mailto therefore gives one empty
                ' entry.
                ReDim Preserve Recipeintlist(0)
                Recipeintlist(0) = mailto
            End If

            ' Any recipient's failure sets this flag and it is never cleared, so a single failure
            ' makes the final result False.
            Dim errnow As Boolean = False
            For Each mailRecipeint In Recipeintlist
                Logger.Debug(String.Format("Working on email for {0}..", mailRecipeint))
                Try
                    Dim message As New Independentsoft.Email.Mime.Message()
                    ' The sender address is used both as the display name and as the address.
                    message.From = New Independentsoft.Email.Mime.Mailbox(mailfrom, mailfrom)
                    message.To.Add(New Independentsoft.Email.Mime.Mailbox(mailRecipeint))
                    message.Subject = mailSubject
                    Logger.Debug("Message created..")
                    Dim MailBodyPart As New Independentsoft.Email.Mime.BodyPart()
                    MailBodyPart.ContentType = New Independentsoft.Email.Mime.ContentType("text", "html", "utf-8")
                    MailBodyPart.ContentTransferEncoding = Independentsoft.Email.Mime.ContentTransferEncoding.QuotedPrintable
                    MailBodyPart.Body = mailBody
                    message.BodyParts.Add(MailBodyPart)

                    Dim client As Independentsoft.Email.Smtp.SmtpClient

                    ' An empty path means no attachment. A path that does not exist is logged, and
                    ' the message is sent without it.
                    If attment = String.Empty Then
                    ElseIf IO.File.Exists(attment) = True Then
                        Dim MailBodyAttachment As New Independentsoft.Email.Mime.Attachment(attment)
                        ' The type is chosen by the end of the lower-cased path, e.g. Report.PDF
                        ' gets application/pdf. Other endings leave ContentType as it was when the
                        ' Attachment was created.
                        If attment.ToLower.EndsWith("pdf") Then
                            MailBodyAttachment.ContentType = New Independentsoft.Email.Mime.ContentType("application", "pdf")
                        ElseIf attment.ToLower.EndsWith("jpg") Then
                            MailBodyAttachment.ContentType = New Independentsoft.Email.Mime.ContentType("image", "jpeg")
                        ElseIf attment.ToLower.EndsWith("docx") Then
                            MailBodyAttachment.ContentType = New Independentsoft.Email.Mime.ContentType("application", "vnd.openxmlformats-officedocument.wordprocessingml.document")
                        End If
                        message.BodyParts.Add(MailBodyAttachment)
                    Else
                        Logger.Warn(String.Format("Attachment {0} is not existing!", attment.ToString))
                    End If

                    Try
                        ' If the client cannot be created, nothing else can run for this
                        ' recipient, so the recipient is marked failed and the loop moves on.
                        client = New Independentsoft.Email.Smtp.SmtpClient(mailsmtp, mailport)
                    Catch exception As Exception
                        Logger.Warn("clsEmail.Create Client: " & exception.Message)
                        errnow = True
                        Continue For
                    End Try


                    Try
                        ' For every type except SSL the connection is opened first, because TLS
                        ' has to upgrade an open connection. A failed connect only sets the flag,
                        ' and the steps below still run.
                        If AUTH_TYPE <> "SSL" Then client.Connect()
                    Catch exception As Exception
                        Logger.Warn("clsEmail.Client.Connect: " & exception.Message)
                        errnow = True
                    End Try

                    Logger.Info("Connected to Client!")

                    If AUTH_TYPE = "SSL" Then
                        client.EnableSsl = True
                        Logger.Info("Authentification via SSL.")
                    ElseIf AUTH_TYPE = "TLS" Then
                        ' TLS upgrades the already open connection, while SSL is only flagged on
                        ' the client here and connects below.
                        client.StartTls()
                        client.EnableSsl = False
                        Logger.Info("Authentification via TLS. SSL disabled")
                    Else
                        client.EnableSsl = False
                        Logger.Info("Authentification NONE. SSL disabled")
                    End If

                    Try
                        ' With SSL the connection opens only after EnableSsl is set, so the flag
                        ' is already in place when it connects.
                        If AUTH_TYPE = "SSL" Then client.Connect()

                    Catch exception As Exception
                        Logger.Warn("clsEmail.Client.Connect: " & exception.Message)
                        errnow = True
                    End Try

                    ' Login is tried in up to three ways. For office365.com hosts the order is
                    ' Login type, then None; for other hosts it is the client's default, then
                    ' Plain, then None. The recipient is skipped, after disconnecting, only when
                    ' the last attempt fails.
                    Try
                        If mailsmtp.Contains("office365.com") Then
                            client.Login(mailUser, mailPW, Independentsoft.Email.AuthenticationType.Login)
                        Else
                            client.Login(mailUser, mailPW)
                        End If

                        Logger.Info("Logged in!")
                    Catch ex As Exception

                        Try
                            If mailsmtp.Contains("office365.com") Then
                                client.Login(mailUser, mailPW, Independentsoft.Email.AuthenticationType.None)
                            Else
                                client.Login(mailUser, mailPW, Independentsoft.Email.AuthenticationType.Plain)
                            End If

                        Catch ex2 As Exception
                            Try
                                client.Login(mailUser, mailPW, Independentsoft.Email.AuthenticationType.None)
                            Catch ex3 As Exception
                                Logger.Warn("clsEmail.Client.Login: " & ex.Message)
                                errnow = True
                                client.Disconnect()

                                Continue For

                            End Try

                        End Try

                    End Try

                    Try
                        ' A send failure disconnects and skips to the next recipient, while a
                        ' successful send disconnects below.
                        client.Send(message)
                        Logger.Info("Message to " & mailRecipeint & " has been send.")
                    Catch exception As Exception
                        Logger.Warn("clsEmail.Client.Send: " & exception.Message)
                        errnow = True
                        client.Disconnect()
                        Continue For
                    End Try

                    client.Disconnect()
                Catch ex As Exception
                    Logger.Error(ex)
                    errnow = True
                End Try


            Next
            ' Example: with recipients a and b where only b's send fails, a still receives the
            ' mail and the result is False.
            If errnow Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function


End Class
