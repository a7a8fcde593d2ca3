Imports System.Threading
Imports SelviRex.Modules.Messaging
Imports SelviRex.Modules.Database
Imports System.IO
Imports SelviRex.Modules.Logging
Imports WMLib = WINDREAMLib
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports System.Text.RegularExpressions

''' <summary>
''' Processes received mail messages one at a time. An entry method records the sender, the
''' upper-cased subject and a bracket-free message id in the shared ClassCurrent state, saves the
''' message to a temp .eml file, and routes it by subject. "[PROCESSMANAGER]" mails are copied to
''' disk, their body is split into an answer line and a length-limited substring, the document named
''' by a [DID#n] tag is looked up, and keyword-matched poll steps write index values to it. Other
''' mails are copied, their allowed attachments are extracted into the profile's temp folder, a
''' history row is written, a rejection mail is queued when no attachment was counted, and the mail
''' may be deleted over IMAP. All steps exchange data through ClassCurrent fields and the
''' ClassCurrent.MessageError flag, so one message's steps must finish before the next message
''' starts.
''' </summary>
Public Class clsWorkEmail
    ''' <summary>
    ''' Shared across all instances, so each constructor call replaces the logger that every
    ''' existing instance writes to.
    ''' </summary>
    Private Shared Logger As Logger
    Private MyLogger As LogConfig

    ''' <summary>
    ''' Used only by EMAIL_DELETE, which opens an IMAP connection with it for each deletion.
    ''' </summary>
    Private _limilab As Limilab
    ''' <summary>
    ''' Runs every SQL Server statement in this class: history rows, the outgoing rejection queue,
    ''' regex patterns, indexing steps, and the document lookup in GET_WMDOC_INFO, which goes
    ''' through a separate connection string.
    ''' </summary>
    Private _DB_MSSQL As clsDatabase
    ''' <summary>
    ''' Gates WORK_INDEXING_STEPS. The two index helper objects below are created only when this is
    ''' True.
    ''' </summary>
    Private _USE_WM As Boolean
    Private _windream As clsWindream_allgemein
    Private _windream_index As clsWindream_Index
    ''' <summary>
    ''' Stays Nothing when no Firebird data source is configured. INSERT_HISTORY_FB checks for that
    ''' and returns False.
    ''' </summary>
    Private _firebird As Firebird
    ''' <summary>
    ''' Reset at the start of each WORK_POLL_STEPS call and set once any keyword matches or the
    ''' direct-answer fallback runs.
    ''' </summary>
    Private _worked_email As Boolean = False
    ''' <summary>
    ''' The default of 1 is replaced by the constructor argument and is then passed as
    ''' SENDING_PROFILE when a rejection mail is queued.
    ''' </summary>
    Private _EmailAccountID As Integer = 1 '1 = Default outgoing account for EA 


    Public Sub New(LogConf As LogConfig, ConStr As String, FB_DATASOURCE As String, FB_DATABASE As String, FB_USER As String, FB_PW As String, USE_WM As Boolean, EmailAccountID As Integer)
        ' All setup shares one Try. An exception stops the remaining assignments and is only
        ' logged, so the instance still exists, with the later fields left as Nothing.
        Try
            Logger = LogConf.GetLogger()
            MyLogger = LogConf

            _limilab = New Limilab(LogConf)
            Logger.Debug("Limilab initialized")

            _DB_MSSQL = New clsDatabase(LogConf, ConStr)
            Logger.Debug("clsWorkmail _email initialized")

            _USE_WM = USE_WM
            If USE_WM Then
                _windream = New clsWindream_allgemein(LogConf)
                _windream_index = New clsWindream_Index(LogConf)
            End If

            ' In VB a Nothing string compares equal to String.Empty, so a missing data source also
            ' skips creating the Firebird connection.
            If Not FB_DATASOURCE = String.Empty Then
                _firebird = New Firebird(LogConf, FB_DATASOURCE, FB_DATABASE, FB_USER, FB_PW)
            End If

            _EmailAccountID = EmailAccountID

        Catch ex As Exception
            Logger.Error(ex)
        End Try


    End Sub
#Region "Main Functions"

    ''' <summary>
    ''' Returns true if everthing is working correct. -> False if any errors are occuring
    ''' </summary>
    Public Function WorkEmailMessage(ByVal MyEmailMessage As IMail) As Boolean
        ' The result is True only when the process-manager path returns True or COMMON_EMAIL_IN
        ' succeeds. A failed temp save, an unreadable temp file, or an "[ADDI]" subject all reach
        ' End Function with no Return, so the function yields the Boolean default, False.
        Try
            'FILL CLASS VARIABLES WITH EMAIL-LEVEL INFO

            'Get some infos
            For Each mailbox1 As MailBox In MyEmailMessage.From
                ' Keeps the address of the last From mailbox. The field is not cleared first, so a
                ' message with no From entries keeps the previous message's sender.
                ClassCurrent.CURRENT_MAIL_FROM = mailbox1.Address()
            Next

            Logger.Debug(String.Format("Working on email from: {0}...Subject: {1}", ClassCurrent.CURRENT_MAIL_FROM, MyEmailMessage.Subject))

            'Delete already present entries from the previous email:
            ClassCurrent.CURRENT_MAIL_BODY_ALL = ""
            ' These body fields are filled only by EXTRACT_BODY. Clearing them here keeps a
            ' previous message's text out of this message's history rows.
            ClassCurrent.CURRENT_MAIL_BODY_ANSWER1 = ""
            ClassCurrent.CURRENT_MAIL_BODY_Substr2 = ""
            ClassCurrent.CURRENT_MAIL_MESSAGE = MyEmailMessage
            ' The subject is upper-cased so that the marker tests below ignore case. With no
            ' subject, the null-conditional leaves Nothing, which is replaced by "" further down.
            ClassCurrent.CURRENT_MAIL_SUBJECT = MyEmailMessage.Subject?.ToUpper

            ' The message id is used in history rows, as the prefix of attachment file names, and
            ' by EMAIL_DELETE. A missing or empty id is replaced by a new GUID so that these still
            ' have a key.
            ClassCurrent.CURRENT_MAIL_MESSAGE_ID = MyEmailMessage.MessageID
            If IsNothing(ClassCurrent.CURRENT_MAIL_MESSAGE_ID) Then
                ClassCurrent.CURRENT_MAIL_MESSAGE_ID = Guid.NewGuid.ToString()
            Else
                If ClassCurrent.CURRENT_MAIL_MESSAGE_ID.Length = 0 Then
                    ClassCurrent.CURRENT_MAIL_MESSAGE_ID = Guid.NewGuid.ToString()
                End If
            End If
            ' Strips angle brackets, so "<a1@host>" becomes "a1@host". Both SQL lookups and file
            ' names use this stripped form.
            ClassCurrent.CURRENT_MAIL_MESSAGE_ID = ClassCurrent.CURRENT_MAIL_MESSAGE_ID.Replace(">", "").Replace("<", "")

            ' Must run before the .Contains calls below; a Nothing subject would otherwise throw
            ' there.
            If IsNothing(ClassCurrent.CURRENT_MAIL_SUBJECT) Then
                ClassCurrent.CURRENT_MAIL_SUBJECT = ""
            Else
                Logger.Debug(String.Format("Subject: {0}...", ClassCurrent.CURRENT_MAIL_SUBJECT))
            End If

            Logger.Debug(String.Format("Working on email from : {0}...", ClassCurrent.CURRENT_MAIL_FROM))

            ' Must run before COMMON_EMAIL_IN, because EXTRACT_ATTACHMENTS skips all work unless
            ' CURRENT_TEMP_MAIL_PATH, set here, names an existing file.
            Dim fileProcessed As Boolean = SAVE2TEMP()
            Dim read As Boolean = False


            'At first we are saving the MailMessage to temp path and read it mainly to process the email in different threads when needed (for example scanner...)
            If fileProcessed Then
                Try
                    ' Opening and closing the file read-only only proves it is accessible; its
                    ' content is not read here.
                    Using fs As FileStream = File.OpenRead(ClassCurrent.CURRENT_TEMP_MAIL_PATH)
                        read = True
                    End Using
                Catch ex As Exception
                    Logger.Warn(String.Format("Could not read the Temp-Mail. Insufficient rights? Message: {0}", ex.Message))
                End Try


                If read Then
                    ' Resets the per-message error flag. The history inserts, EMAIL_DELETE and
                    ' EXTRACT_ATTACHMENTS' result all depend on it, and any later step may set it.
                    ClassCurrent.MessageError = False

                    ' Tested against the upper-cased subject, so "[ProcessManager]" also matches.
                    ' The process-manager result is returned as is.
                    If ClassCurrent.CURRENT_MAIL_SUBJECT.Contains("[PROCESSMANAGER]") Then 'New ProcessManager dedicated to Module 
                        Return PROCESS_MANAGER_IN()
                    Else
                        ' Unlike the test above, this one uses the original subject and is
                        ' case-sensitive. A Nothing subject gives a Nothing Boolean, which If
                        ' treats as False.
                        If MyEmailMessage.Subject?.Contains("[ADDI]") Then
                            'Part til deliver to earlier process...do something here...
                        Else
                            'COMMON_EMAIL_IN
                            'Further Process has to be switched through POLLPROCESSSTEPs
                            'CURRENT_MAIL_BODY_ANSWER1 is 1st line of e-mail-body
                            Logger.Info("CommonEmail-Process-Sniffer")
                            ' The history row is written only after COMMON_EMAIL_IN succeeds, and
                            ' INSERT_HISTORY_MSSQL itself skips the insert when MessageError is
                            ' set.
                            If COMMON_EMAIL_IN() Then
                                INSERT_HISTORY_MSSQL()

                                'sende ablehnungsmail falls keine dokumente in der email vorhanden waren
                                If CURRENT_ATTMT_COUNT = 0 Then
                                    Logger.Info("### Mail contained no Attachments!! ###")

                                    Dim oMessage As String = EmailStrings.EMAIL_NO_FERDS
                                    Dim oMessageId As String = ClassCurrent.CURRENT_MAIL_MESSAGE_ID
                                    ' AddToEmailQueueMSSQL looks up the history row just inserted
                                    ' by this message id. Without that row, no rejection mail is
                                    ' queued.
                                    AddToEmailQueueMSSQL(oMessageId, oMessage, "No Attachments", _EmailAccountID)
                                End If
                                Return True
                            Else
                                Return False
                            End If

                        End If

                    End If

                End If
            End If

        Catch ex As Exception
            ' Any unexpected exception is logged and reported as False, so the caller sees the
            ' same result as for a normal failure.
            Logger.Error(ex)
            Return False
        End Try
    End Function
    Public Function WorkEmailMessageLimi(ByVal MyEmailMessage As IMail) As Boolean
        ' Runs the same pipeline as WorkEmailMessage. It resolves the message id before reading
        ' the sender and folds the Nothing and empty checks into one String.IsNullOrEmpty test.
        Try
            'FILL CLASS VARIABLES WITH EMAIL-LEVEL INFO

            'Delete already present entries from the previous email:
            ClassCurrent.CURRENT_MAIL_BODY_ALL = ""
            ClassCurrent.CURRENT_MAIL_BODY_ANSWER1 = ""
            ClassCurrent.CURRENT_MAIL_BODY_Substr2 = ""
            ClassCurrent.CURRENT_MAIL_MESSAGE = MyEmailMessage
            ClassCurrent.CURRENT_MAIL_SUBJECT = MyEmailMessage.Subject?.ToUpper
            ClassCurrent.CURRENT_MAIL_MESSAGE_ID = MyEmailMessage.MessageID
            ' An empty or missing id becomes a new GUID, for example "3f2a…", and the bracket
            ' stripping below then leaves it unchanged.
            If String.IsNullOrEmpty(ClassCurrent.CURRENT_MAIL_MESSAGE_ID) Then ClassCurrent.CURRENT_MAIL_MESSAGE_ID = Guid.NewGuid.ToString()
            ClassCurrent.CURRENT_MAIL_MESSAGE_ID = ClassCurrent.CURRENT_MAIL_MESSAGE_ID.Replace(">", "").Replace("<", "")

            'Get some infos
            For Each mailbox1 As MailBox In MyEmailMessage.From
                ClassCurrent.CURRENT_MAIL_FROM = mailbox1.Address()
            Next
            ' Logs the whole From collection's ToString rather than the single address stored in
            ' CURRENT_MAIL_FROM.
            Logger.Debug(String.Format("Working on email from: {0}...Subject: {1}", MyEmailMessage.From.ToString, MyEmailMessage.Subject))


            If IsNothing(ClassCurrent.CURRENT_MAIL_SUBJECT) Then
                ClassCurrent.CURRENT_MAIL_SUBJECT = ""
            Else
                Logger.Debug(String.Format("Subject: {0}...", ClassCurrent.CURRENT_MAIL_SUBJECT))
            End If

            Logger.Debug(String.Format("Working on email from : {0}...", ClassCurrent.CURRENT_MAIL_FROM))

            ' SAVE2TEMP also deletes every leftover file in the temp folder, so only this
            ' message's .eml remains there.
            Dim fileProcessed As Boolean = SAVE2TEMP()
            Dim read As Boolean = False


            'At first we are saving the MailMessage to temp path and read it mainly to process the email in different threads when needed (for example scanner...)
            If fileProcessed Then
                Try
                    Using fs As FileStream = File.OpenRead(ClassCurrent.CURRENT_TEMP_MAIL_PATH)
                        read = True
                    End Using
                Catch ex As Exception
                    Logger.Warn(String.Format("Could not read the Temp-Mail. Insufficient rights? Message: {0}", ex.Message))
                End Try


                If read Then
                    ' Cleared before dispatch so that errors flagged while handling the previous
                    ' message do not block history writes or deletion.
                    ClassCurrent.MessageError = False

                    If ClassCurrent.CURRENT_MAIL_SUBJECT.Contains("[PROCESSMANAGER]") Then 'New ProcessManager dedicated to Module 
                        Return PROCESS_MANAGER_IN()
                    Else
                        ' An "[ADDI]" subject takes no action here and falls out of the function
                        ' with the default False.
                        If MyEmailMessage.Subject?.Contains("[ADDI]") Then
                            'Part til deliver to earlier process...do something here...
                        Else
                            'COMMON_EMAIL_IN
                            'Further Process has to be switched through POLLPROCESSSTEPs
                            'CURRENT_MAIL_BODY_ANSWER1 is 1st line of e-mail-body
                            Logger.Info("CommonEmail-Process-Sniffer")
                            If COMMON_EMAIL_IN() Then
                                INSERT_HISTORY_MSSQL()

                                'sende ablehnungsmail falls keine dokumente in der email vorhanden waren
                                If CURRENT_ATTMT_COUNT = 0 Then
                                    Logger.Info("### Mail contained no Attachments!! ###")
                                    'Do Response for Reciever
                                    Dim oMessage As String = EmailStrings.EMAIL_NO_FERDS
                                    Dim oMessageId As String = ClassCurrent.CURRENT_MAIL_MESSAGE_ID
                                    ' Queued against the history row written by
                                    ' INSERT_HISTORY_MSSQL on the line above, under the account id
                                    ' given to the constructor.
                                    AddToEmailQueueMSSQL(oMessageId, oMessage, "No Attachments", _EmailAccountID)
                                End If

                                Return True
                            Else
                                Return False
                            End If

                        End If

                    End If

                End If
            End If

        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function

    Public Sub AddToEmailQueueMSSQL(MessageId As String, BodyText As String, SourceProcedure As String, pEmailAccountId As Integer)
        ' Queues a rejection mail back to the sender. It needs a TBEMLP_HISTORY row for MessageId
        ' to use as REFERENCE_ID; without one it only logs a warning. Errors are logged and never
        ' raised to the caller.
        Try
            'Get missing infos
            Dim oMailAddresses As String = ""
            ' The subject is the configured prefix followed by the rejected-subject text, for
            ' example "<prefix> - <rejected text>".
            Dim oSubject As String = String.Format("{0} - {1}", My.Settings.PraefixSubject, EmailStrings.EMAIL_SUBJECT_REJECTED)
            Dim oUserAdded As String = "DDEmailProfiler"
            ' Single quotes are doubled in the caller's text and in the subject info, because both
            ' end up inside a quoted SQL literal.
            Dim oBodyText As String = BodyText.Replace("'", "''")
            Dim oSubjectInfo As String = String.Format(EmailStrings.EMAIL_SUBJECT_TEXT, ClassCurrent.CURRENT_MAIL_SUBJECT).Replace("'", "''")
            Dim oReason As String = oBodyText + oSubjectInfo
            ' The reason, built from the body text plus the subject info, is wrapped in the
            ' configured template. Its variable parts are already quote-doubled, so oBody is
            ' inserted below without SqlEscape, which would double the quotes again.
            Dim oBody As String = String.Format(EmailStrings.EMAIL_WRAPPING_TEXT, oReason)

            'Get SenderAddress
            Dim FromAdress As String = ClassCurrent.CURRENT_MAIL_FROM
            ' With no sender address the mail is still queued, with an empty recipient.
            If IsNothing(FromAdress) OrElse String.IsNullOrWhiteSpace(FromAdress) Then
                Logger.Warn("Could not find email-address for MessageId {0}", MessageId)
                oMailAddresses = String.Empty
            Else
                oMailAddresses = FromAdress
            End If

            Logger.Debug("Trying to generate Email:")
            Logger.Debug("To: {0}", oMailAddresses)
            Logger.Debug("Subject: {0}", oSubject)
            Logger.Debug("Body {0}", oBody)

            ' MAX(GUID) picks the newest history row when the same message id was recorded more
            ' than once.
            Dim sqlcommand_get_pk As String = String.Format("Select MAX(GUID) FROM TBEMLP_HISTORY WHERE EMAIL_MSGID = '{0}'", SqlEscape(MessageId))
            Dim oHistoryID As Object = _DB_MSSQL.Execute_Scalar(sqlcommand_get_pk)

            ' No history row gives Nothing or DBNull, so the insert is skipped.
            If IsNumeric(oHistoryID) Then
                ' REMINDER_TYPE_ID and WF_ID are fixed at 77. SENDING_PROFILE is the account id,
                ' and REFERENCE_ID is the numeric history id, inserted unquoted.
                Dim sqlcommand_insert As String = String.Format("INSERT INTO [dbo].[TBEMLP_EMAIL_OUT] (
                        [REMINDER_TYPE_ID]
                       ,[SENDING_PROFILE]
                       ,[REFERENCE_ID]
                       ,[REFERENCE_STRING]
                       ,[WF_ID]
                       ,[EMAIL_ADRESS]
                       ,[EMAIL_SUBJ]
                       ,[EMAIL_BODY]
                       ,[COMMENT]
                       ,[ADDED_WHO])
                 VALUES
                       (77
                       ,{0}
                       ,{1}
                       ,'{2}'
                       ,77
                       ,'{3}'
                       ,'{4}'
                       ,'{5}'
                       ,'{6}'
                       ,'{7}')", pEmailAccountId, oHistoryID, SqlEscape(MessageId), SqlEscape(oMailAddresses), SqlEscape(oSubject), oBody, SqlEscape(SourceProcedure), oUserAdded)

                ' Passes False as the second argument of Execute_non_Query, as every other insert
                ' in this class does.
                _DB_MSSQL.Execute_non_Query(sqlcommand_insert, False)
            Else
                Logger.Warn(String.Format("!! Could not get oHistoryID in AddToEmailQueueMSSQL [{0}]", sqlcommand_get_pk))
            End If

        Catch ex As Exception
            Logger.Error(ex)
        End Try
    End Sub

    Private Function PROCESS_MANAGER_IN() As Boolean
        ' Always returns True unless an exception occurs, whether or not the "[EA]" branch or any
        ' poll step ran. Settings from the last "ProcessManager" row remain in ClassCurrent for
        ' the steps after the loop.
        Try

            Dim oDeleteMail As Boolean = False

            Logger.Info(String.Format("PM-related message found....[{0}]", ClassCurrent.CURRENT_MAIL_MESSAGE.Subject))
            Logger.Debug(String.Format("PM-related message found....[{0}]", ClassCurrent.CURRENT_MAIL_MESSAGE.Subject))

            ' DataTable.Select filter syntax. Only rows of the "ProcessManager" process are used.
            Dim sFilter As String = "PROCESS_NAME = 'ProcessManager'"
            Dim dt_Poll_Current As DataTable = ClassCurrent.DT_POLL_PROCESS

            For Each drPoll As DataRow In dt_Poll_Current.Select(sFilter)

                'WM_REFERENCE_INDEX - Index to compare
                Try
                    ' Reading a DBNull into this field throws, so the catch sets the index to
                    ' Nothing instead of aborting the row.
                    ClassCurrent.WM_REFERENCE_INDEX = drPoll("WM_REFERENCE_INDEX")
                Catch ex As Exception
                    Logger.Debug(String.Format("PM_IN Attention WM_REFERENCE_INDEX seems to be Empty/null: {0}", ex.Message))
                    ClassCurrent.WM_REFERENCE_INDEX = Nothing
                End Try


                ClassCurrent.WM_VECTOR_LOG = drPoll("WM_VECTOR_LOG")

                ClassCurrent.WM_OBJEKTTYPE = drPoll("WM_OBJEKTTYPE")
                ClassCurrent.WM_IDX_BODY_TEXT = drPoll("WM_IDX_BODY_TEXT")
                ClassCurrent.WM_IDX_BODY_SUBSTR_LENGTH = drPoll("WM_IDX_BODY_SUBSTR_LENGTH")
                ' Taken from each row in turn, so the last matching row decides whether the mail
                ' is deleted.
                oDeleteMail = drPoll("DELETE_MAIL")

                ' Passes False so that the disk copy is named after the subject. The body is split
                ' only when the copy succeeded or copying is disabled.
                If COPY2HDD(drPoll("COPY_2_HDD"), drPoll("PATH_ORIGINAL"), drPoll("PATH_EMAIL_ERRORS"), False) Then
                    EXTRACT_BODY()
                End If
            Next

            ' Checked on the upper-cased subject. Without the "[EA]" marker, nothing is indexed
            ' and the mail is not deleted.
            If ClassCurrent.CURRENT_MAIL_SUBJECT.Contains("[PROCESSMANAGER][EA]") Then
                Logger.Info(String.Format("Message referencing to EASY-APPROVAL...."))
                Logger.Debug(String.Format("Message referencing to EASY-APPROVAL...."))

                'Just to Mark the Origin
                ClassCurrent.CURRENT_MAIL_PROCESS_NAME = "DD EasyApproval via Mail"

                ' An empty first body line, for example after EXTRACT_BODY failed, skips the
                ' document lookup and all poll steps.
                If Not ClassCurrent.CURRENT_MAIL_BODY_ANSWER1 = "" Then
                    If ClassCurrent.CURRENT_MAIL_BODY_ANSWER1.EndsWith(":") Then
                        Logger.Info(String.Format("Keyword contained a : at end...removing it..."))
                        ' Replace removes every colon, not only the trailing one, so "JA:" becomes
                        ' "JA" and "A:B:" becomes "AB". Keywords are compared to the whole line,
                        ' so the colon would otherwise block a match.
                        ClassCurrent.CURRENT_MAIL_BODY_ANSWER1 = ClassCurrent.CURRENT_MAIL_BODY_ANSWER1.Replace(":", "")
                    End If

                    ' GET_WMDOC_INFO sets CURRENT_WM_DOC, which IndexFile needs. Poll steps run
                    ' only when the document was found.
                    If GET_WMDOC_INFO() = True Then 'wm_DOC and dwDocID and Substitute 10644 -> 133092 - needed
                        If ClassCurrent.DT_STEPS.Rows.Count > 0 Then
                            WORK_POLL_STEPS()
                        Else
                            Logger.Info("No steps configured for this Profile ....")
                        End If
                    End If
                End If

                ' A non-empty CURRENT_DEBUG_LOCAL_EMAIL suppresses deletion, so the mail stays in
                ' the mailbox.
                If ClassCurrent.CURRENT_DEBUG_LOCAL_EMAIL = "" Then
                    EMAIL_DELETE(oDeleteMail)
                End If
            End If

            'new ProcessManager will replace all functions working before. The process manager works a separate profile and is processing according the subject-line
            Return True

        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function
    Public Function COMMON_EMAIL_IN() As Boolean
        ' Uses the first "Attachment Sniffer" or "ZugFeRD-Parser" row whose disk copy and
        ' attachment extraction both succeed. The first failure returns False at once and skips
        ' deletion. With no matching rows it returns True, and CURRENT_ATTMT_COUNT keeps whatever
        ' value it had before.
        Try
            Dim oDeleteMail As Boolean = False

            Logger.Info(String.Format("COMMON_EMAIL_IN...Subject [{0}]", ClassCurrent.CURRENT_MAIL_MESSAGE.Subject))
            Logger.Debug(String.Format("COMMON_EMAIL_IN...Subject [{0}]", ClassCurrent.CURRENT_MAIL_MESSAGE.Subject))

            ' Both process names are accepted, so rows of either kind drive the same extraction.
            Dim sFilter As String = "PROCESS_NAME = 'Attachment Sniffer' or PROCESS_NAME = 'ZugFeRD-Parser'"

            Dim dt_Poll_Current As DataTable = ClassCurrent.DT_POLL_PROCESS
            For Each drPoll As DataRow In dt_Poll_Current.Select(sFilter)
                ' Read before the copy so that the row's delete setting is the one used after the
                ' loop exits.
                oDeleteMail = drPoll("DELETE_MAIL")
                ClassCurrent.CURRENT_MAIL_PROCESS_NAME = drPoll("PROCESS_NAME")

                'WM_REFERENCE_INDEX - Index to compare
                Try
                    ClassCurrent.WM_REFERENCE_INDEX = drPoll("WM_REFERENCE_INDEX")
                Catch ex As Exception
                    Logger.Debug(String.Format("Attention WM_REFERENCE_INDEX seems to be Empty/null: {0}", ex.Message))
                    ClassCurrent.WM_REFERENCE_INDEX = Nothing
                End Try

                ' A DBNull vector-log column is tolerated here by storing Nothing. WORK_POLL_STEPS
                ' skips vector logging in that case.
                Try
                    ClassCurrent.WM_VECTOR_LOG = drPoll("WM_VECTOR_LOG")
                Catch ex As Exception
                    ClassCurrent.WM_VECTOR_LOG = Nothing
                End Try


                ClassCurrent.WM_OBJEKTTYPE = drPoll("WM_OBJEKTTYPE")

                ClassCurrent.WM_IDX_BODY_TEXT = drPoll("WM_IDX_BODY_TEXT")
                ClassCurrent.WM_IDX_BODY_SUBSTR_LENGTH = drPoll("WM_IDX_BODY_SUBSTR_LENGTH")

                'PATH_ORIGINAL (old PATH2HDD)

                If COPY2HDD(drPoll("COPY_2_HDD"), drPoll("PATH_ORIGINAL"), drPoll("PATH_EMAIL_ERRORS"), True) Then
                    ' COPY2HDD is called with True, so the disk copy is named after the message
                    ' id. Attachments are then saved into the row's PATH_EMAIL_TEMP.
                    If EXTRACT_ATTACHMENTS(drPoll("PATH_EMAIL_TEMP"), drPoll("PATH_EMAIL_ERRORS")) = True Then
                        ' Stops after the first successful row, so further matching rows are not
                        ' processed for this mail.
                        Exit For
                    Else
                        Logger.Warn("!##Returning false from EXTRACT_ATTACHMENTS!##")
                        Return False
                    End If

                Else
                    Return False
                End If
            Next
            ' Reached only after success. EMAIL_DELETE also does nothing unless the row enabled
            ' deletion and no error was flagged.
            If ClassCurrent.CURRENT_DEBUG_LOCAL_EMAIL = "" Then
                EMAIL_DELETE(oDeleteMail)
            End If
            Return True




        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function
#End Region
    Private Function SAVE2TEMP()

        Try
            ' Returns True only when the .eml file exists after saving. Exceptions clear
            ' CURRENT_TEMP_MAIL_PATH, which later stops EXTRACT_ATTACHMENTS. The return type is
            ' undeclared, so callers receive an Object holding the Boolean.
            Logger.Debug("In SAVE2TEMP...")

            ' A fixed subfolder of the user's temp path is used. It is emptied on every call, so
            ' only the current mail's file should remain.
            Dim oTempPath As String = Path.Combine(Path.GetTempPath, "DD_EmailProfiler")
            Logger.Debug(String.Format("oTempPath is: {0} ...", oTempPath))
            If Not Directory.Exists(oTempPath) Then
                Directory.CreateDirectory(oTempPath)
            Else
                Logger.Debug(String.Format("SAVE2TEMP - oTempPath [{0}] is already existing!!", oTempPath))
            End If


            'Delete any leftover files
            For Each f In Directory.GetFiles(oTempPath)
                ' Files that cannot be deleted, for example because they are locked, are silently
                ' left in place. That is the case the uniqueness loop below handles.
                Try
                    File.Delete(f)
                Catch ex As Exception
                End Try
            Next

            Dim read As Boolean = False
            ' The subject without spaces is used as the file name. For example, "Order 12/5"
            ' becomes "Order12/5", and ToFileName removes the slash, giving "Order125.eml". A
            ' Nothing subject gives just ".eml".
            Dim oFilePath As String = Path.Combine(oTempPath, (ToFileName(ClassCurrent.CURRENT_MAIL_MESSAGE.Subject?.Replace(" ", "")) & ".eml"))

            Dim counter_subj As Integer = 1
            ' A clash gets a numeric prefix: "2_Order125.eml", then "3_Order125.eml", and so on,
            ' until a free name is found.
            If File.Exists(oFilePath) Then 'Dateiname muss einzigartig sein. Daher wird vorher geprüft ob es vorhanden ist.... Falls ja wird automatisch ein Counter vorangestellt um die Datei trotzdem verarbeiten zu können.
                Do Until Not File.Exists(oFilePath)
                    counter_subj = counter_subj + 1
                    oFilePath = Path.Combine(oTempPath, counter_subj & "_" & (ToFileName(ClassCurrent.CURRENT_MAIL_MESSAGE.Subject?.Replace(" ", "")) & ".eml"))
                Loop
            End If
            'Wait for file to be saved to temppath
            ClassCurrent.CURRENT_MAIL_MESSAGE.Save(oFilePath)
            ClassCurrent.CURRENT_TEMP_MAIL_PATH = oFilePath
            Logger.Debug(String.Format("Email saved to Temppath {0}", ClassCurrent.CURRENT_TEMP_MAIL_PATH))

            Dim breakCtr As Integer = 0
            Dim breakKey As Boolean = False
            ' Waits in 1-second steps. After the 11th sleep the counter exceeds 10 and the wait
            ' gives up, so it waits at most about 11 seconds.
            While Not File.Exists(ClassCurrent.CURRENT_TEMP_MAIL_PATH)
                Thread.Sleep(1000)
                breakCtr += 1
                If breakCtr > 10 Then
                    Logger.Warn("It took to long to save the mail to Temppath!")
                    breakKey = True
                    Exit While
                End If
            End While

            'break here if this email is corrupt!
            If breakKey Then
                read = False
            Else
                If File.Exists(ClassCurrent.CURRENT_TEMP_MAIL_PATH) Then
                    read = True
                End If
            End If

            ' The path is recorded in TEMP_FILES even when the wait timed out.
            ClassCurrent.TEMP_FILES.Add(oFilePath)
            Return read
        Catch ex As Exception
            Logger.Error(ex)
            ClassCurrent.CURRENT_TEMP_MAIL_PATH = Nothing
            Return False
        End Try
    End Function

    Private Function COPY2HDD(copy_2_hdd As Boolean, pathOriginal As String, pathemail_errors As String, messageid As Boolean) As Boolean
        ' Returns True when copying is disabled, when pathOriginal does not exist, or when a file
        ' of the same name is already there. Returns False only on a zero-length save or an
        ' exception. An existing file is never overwritten.
        Try
            'Email saved to c:\daten\????MessageID.eml

            'messageid is configured in PollProfile. If active the HDD-Filename will be named according ClassCurrent.CURRENT_MAIL_MESSAGE.MessageID instead of the file-subject
            'Main-Reason is invalid/temp-failing characters.

            If copy_2_hdd = True Then
                Logger.Debug("COPY_2_HDD is ACTIVE!")
                ClassCurrent.PATH_ERROR = pathemail_errors   'PATH_EMAIL_ERRORS - Used in the Profile and will be saved with the MAIL when extracting the Addis and Attachments
                ' A missing target folder is not treated as an error and falls through to the
                ' final Return True.
                If Directory.Exists(pathOriginal) Then
                    Dim oFilepath As String = pathOriginal
                    If Not messageid Then
                        oFilepath = oFilepath & "\" & ToFileName(ClassCurrent.CURRENT_MAIL_MESSAGE.Subject?.Replace(" ", "")) & ".eml" 'Filename will be set with subject
                    Else
                        oFilepath = oFilepath & "\" & ToFileName(ClassCurrent.CURRENT_MAIL_MESSAGE.MessageID) & ".eml" 'Filename will be set with the MessageID
                    End If

                    'Remove invalidChars:

                    Dim cleanPath As String = String.Join("", oFilepath.Split(Path.GetInvalidPathChars()))

                    ' The file is written only when the name is not yet taken, so the first saved
                    ' copy of a mail is kept.
                    If Not File.Exists(cleanPath) Then 'Einzigartigkeit wird dadurch garantiert das er die Datei erst runterlädt wenn vorher noch keine gleichnamige vorfindet.
                        Try 'Falls die Datei bereits existiert und will man dies bei der Bearbeitung nicht löschen müssen.......
                            ' The file is known not to exist at this point, so the delete only
                            ' fails on an I/O error, which aborts the copy with False.
                            File.Delete(cleanPath)
                        Catch ex As Exception
                            Logger.Error(ex)
                            Return False
                        End Try
                        'Check for Filesize > 0
                        ClassCurrent.CURRENT_MAIL_MESSAGE.Save(cleanPath)
                        Dim fi As New FileInfo(cleanPath)
                        Dim oFileLenth As Long = fi.Length
                        ' A zero-byte file counts as a failed save and is removed, so a later run
                        ' can save it again under the same name.
                        If oFileLenth > 0 Then 'Dateigröße > 0
                            Logger.Info(String.Format("[COPY2HDD] Email saved to ({0})", cleanPath))
                            Return True
                        Else 'Zero byte file
                            Logger.Warn("##!! oFileLenth  is 0 !!##")
                            Try 'delete the file as there is nothing at all

                                File.Delete(cleanPath)
                            Catch ex As Exception
                                Logger.Error(ex)
                            End Try
                            Return False
                        End If

                    Else
                        ' Counts as success, so a mail processed again still continues to
                        ' extraction.
                        Logger.Info("COPY2HDD  (" & ClassCurrent.CURRENT_MAIL_MESSAGE.Subject & ") already existing in [{cleanPath}]!", False, "RUN_THREAD.COPY_2_HDD")
                        Return True
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function


    Private Function EXTRACT_BODY()

        ' Splits the plain-text body into CURRENT_MAIL_BODY_ANSWER1 (the first non-empty line) and
        ' CURRENT_MAIL_BODY_Substr2 (the lines after it). Two regexes from TBDD_FUNCTION_REGEX are
        ' removed from the body first. An empty body or an exception sets MessageError and returns
        ' False. The success path returns the default value, and callers ignore the result.
        ClassCurrent.TEMP_HTML_RESULTS.Clear()

        ' Both patterns come from one query with no ORDER BY, so which row is pattern 1 and which
        ' is pattern 2 depends on the row order the database returns.
        Dim dt_RegexHTML As DataTable = _DB_MSSQL.Return_Datatable("SELECT * FROM TBDD_FUNCTION_REGEX WHERE UPPER(FUNCTION_NAME) IN (UPPER('EMAIL_PROFILER - RemoveHTMLText'),UPPER('EMAIL_PROFILER - RemoveHTMLText1'))")

        If Not IsNothing(ClassCurrent.CURRENT_MAIL_MESSAGE.Text) Then
            ClassCurrent.CURRENT_MAIL_BODY_ALL = ClassCurrent.CURRENT_MAIL_MESSAGE.Text
        End If

        If Not IsNothing(ClassCurrent.CURRENT_MAIL_BODY_ALL) Then

            'configure the two Regex-functions

            Dim oRegPattern_HTML_1 As String
            Try
                ' A missing row leaves the pattern as an empty string.
                oRegPattern_HTML_1 = dt_RegexHTML.Rows(0).Item("REGEX")
            Catch ex As Exception
                oRegPattern_HTML_1 = ""
            End Try

            Dim oRegPattern_HTML_2 As String
            Try
                oRegPattern_HTML_2 = dt_RegexHTML.Rows(1).Item("REGEX")
            Catch ex As Exception
                oRegPattern_HTML_2 = ""
            End Try

            'remove the first part of html
            Dim oRegex As New System.Text.RegularExpressions.Regex(oRegPattern_HTML_1,
                Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Each match found in the text before removal is stripped with String.Replace, which
            ' deletes every occurrence of that exact value, not only the matched position.
            Dim cleanedMatch As Match = oRegex.Match(ClassCurrent.CURRENT_MAIL_BODY_ALL)
            Dim cleanedBodyText = ClassCurrent.CURRENT_MAIL_BODY_ALL

            While cleanedMatch.Success
                cleanedBodyText = cleanedBodyText.Replace(cleanedMatch.Value, "")
                cleanedMatch = cleanedMatch.NextMatch()
            End While
            Logger.Debug(String.Format("Cleared bodytext after Regex1 is: {0}", cleanedBodyText))

            'remove second part of html
            oRegex = New System.Text.RegularExpressions.Regex(oRegPattern_HTML_2,
                Text.RegularExpressions.RegexOptions.IgnoreCase)
            cleanedMatch = oRegex.Match(cleanedBodyText)

            While cleanedMatch.Success
                cleanedBodyText = cleanedBodyText.Replace(cleanedMatch.Value, "")
                cleanedMatch = cleanedMatch.NextMatch()
            End While
            Logger.Debug(String.Format("Cleared bodytext after Regex2 is: {0}", cleanedBodyText))

            ' The cleaned text replaces the raw body and is also what the history inserts store as
            ' EMAIL_BODY.
            ClassCurrent.CURRENT_MAIL_BODY_ALL = cleanedBodyText
        Else
            Logger.Info("Mailbody still is nothing after bodyExtraction!!")
        End If

        'copy the answer-string into the answer-field (the first line)

        Try

            ' A Nothing body also compares equal to String.Empty in VB, so a mail without text
            ' ends here with MessageError set.
            If ClassCurrent.CURRENT_MAIL_BODY_ALL = String.Empty Then
                Logger.Warn("Mailbody is empty. Email can not be processed! - Please check the html-structure")
                Logger.Info("EXCEPTION - Mailbody is empty.Email can not be processed! - Please check the html-structure")
                ClassCurrent.MessageError = True
                Return False
            Else
                Logger.Debug(String.Format("Length of Body is [{0}] - Body Text is [{1}]", ClassCurrent.CURRENT_MAIL_BODY_ALL.Length, ClassCurrent.CURRENT_MAIL_BODY_ALL))
                'remove all linefeeds
                ClassCurrent.CURRENT_MAIL_BODY_ALL = ClassCurrent.CURRENT_MAIL_BODY_ALL.Replace(vbLf, "")

                ' After LF characters are removed, splitting on CR gives one entry per line. For
                ' example, "JA\r\nok\r\nmore\r\n## sig" becomes "JA", "ok", "more", "## sig".
                Dim oLines() As String = ClassCurrent.CURRENT_MAIL_BODY_ALL.Split(vbCr)

                Dim iLinecounter As Integer = 0
                Dim iMaxLengthCounter As Integer = 0
                For Each oLine As String In oLines

                    'remove line breaks
                    oLine = oLine.Replace(vbCrLf, "")

                    ' Blank lines are skipped and not counted, so the answer is the first
                    ' non-empty line.
                    If oLine = String.Empty Then
                        Continue For
                    End If

                    iLinecounter += 1

                    'Answer 1 ist die 1. (aktuelle Zeile) aus dem Mailbody...
                    If iLinecounter = 1 Then
                        ' In the example, ANSWER1 becomes "JA". PROCESS_MANAGER_IN compares this
                        ' line to the poll-step keywords.
                        ClassCurrent.CURRENT_MAIL_BODY_ANSWER1 = oLine
                    Else
                        'wenn oLine.StartWith "##" dann for-Schleife breaken
                        If oLine.StartsWith("##") Then
                            ' A line starting with "##" ends the substring, so that line and
                            ' everything after it stay out of Substr2.
                            Exit For
                        End If


                        ' The second non-empty line becomes Substr2 without any length check.
                        If iLinecounter = 2 Then
                            ClassCurrent.CURRENT_MAIL_BODY_Substr2 = oLine
                        Else
                            ' Later lines are appended only while the running length of lines from
                            ' the second one on stays below WM_IDX_BODY_SUBSTR_LENGTH. With a
                            ' limit of 10, "ok" (2) and then "more" (2 + 4 = 6 < 10) give
                            ' "ok\r\nmore".
                            If iMaxLengthCounter + oLine.Length >= ClassCurrent.WM_IDX_BODY_SUBSTR_LENGTH Or oLine.StartsWith("##") Then
                                Exit For
                            Else
                                ClassCurrent.CURRENT_MAIL_BODY_Substr2 = ClassCurrent.CURRENT_MAIL_BODY_Substr2 + vbCrLf + oLine
                            End If
                        End If
                        ' The length count covers only the text of lines from the second one on;
                        ' the added CRLF separators are not counted.
                        iMaxLengthCounter += oLine.Length
                    End If
                Next
                Logger.Debug(String.Format("MailBody-ANSWER1:...[{0}]", ClassCurrent.CURRENT_MAIL_BODY_ANSWER1))
                Logger.Debug(String.Format("MailBody-ANSWER2:...[{0}]", ClassCurrent.CURRENT_MAIL_BODY_Substr2))

                ' Only logged. PROCESS_MANAGER_IN then skips document lookup and poll steps
                ' because the answer is empty.
                If ClassCurrent.CURRENT_MAIL_BODY_ANSWER1 = String.Empty Then
                    Logger.Warn("CURRENT_MAIL_BODY_ANSWER1 is String.Empty: So the answer will interpreted as empty!")
                End If
            End If


        Catch ex As Exception
            Logger.Error(ex)
            ClassCurrent.MessageError = True
            Return False
        End Try
    End Function
    Private Function EXTRACT_ATTACHMENTS(pathemailtemp As String, pathemail_errors As String)

        ' Saves each allowed attachment as "<message id>~<cleaned name>" in PATH_TEMP, records it
        ' in the history tables, and stores the count in CURRENT_ATTMT_COUNT. Returns False when
        ' MessageError is set by the end, including errors flagged earlier for the same message.
        ' The return type is undeclared, so the Boolean comes back as an Object.
        Logger.Debug("In EXTRACT_ATTACHMENTS...")

        ' Kept in ClassCurrent so that later processing uses the same folders as this profile row.
        ClassCurrent.PATH_TEMP = pathemailtemp                 'PATH_EMAIL_TEMP - The path to save the additionals from the Mailbody AND as well the Attachments to!
        ClassCurrent.PATH_ERROR = pathemail_errors             'PATH_EMAIL_ERRORS - Used in the Profile and will be saved with the MAIL when extracting the Addis and Attachments

        Logger.Debug(String.Format("PATH_TEMP[{0}]", ClassCurrent.PATH_TEMP))
        Dim oAttachmentFileString

        Dim count_attach As Integer = 0

        Try

            ' The temp .eml must still exist. Otherwise no attachment is handled and the count is
            ' set to 0.
            If ClassCurrent.CURRENT_TEMP_MAIL_PATH <> Nothing Then
                If File.Exists(ClassCurrent.CURRENT_TEMP_MAIL_PATH) Then 'diese Schleife wird jetzt richtig ausgeführt. Die PDF-Datei wird vorübergehend heruntergeladen - aufm PC
                    ' The first pass saves every attachment under its bare SafeFileName, a
                    ' relative path that resolves against the process's current directory.
                    For Each aFile As Limilabs.Mail.MIME.MimeData In ClassCurrent.CURRENT_MAIL_MESSAGE.Attachments
                        aFile.Save(aFile.SafeFileName)
                    Next

                    'save attachment(s) To asfolder

                    For Each aFile As Limilabs.Mail.MIME.MimeData In ClassCurrent.CURRENT_MAIL_MESSAGE.Attachments
                        ' The lower-cased name is used only for the extension test. The saved file
                        ' keeps the original casing.
                        Dim oAttachmentFile As String = aFile.SafeFileName.ToLower
                        Dim fileExtensionGood As Boolean = False

                        ' Seven suffixes are accepted: pdf, xls, xlsx, doc, docx, ppt and pptx.
                        ' The test is a plain EndsWith with no dot, so a name such as "scanpdf"
                        ' also passes.
                        If oAttachmentFile.EndsWith("pdf") Then
                            fileExtensionGood = True
                        ElseIf oAttachmentFile.EndsWith("xls") Then
                            fileExtensionGood = True
                        ElseIf oAttachmentFile.EndsWith("xlsx") Then
                            fileExtensionGood = True
                        ElseIf oAttachmentFile.EndsWith("doc") Then
                            fileExtensionGood = True
                        ElseIf oAttachmentFile.EndsWith("docx") Then
                            fileExtensionGood = True
                        ElseIf oAttachmentFile.EndsWith("ppt") Then
                            fileExtensionGood = True
                        ElseIf oAttachmentFile.EndsWith("pptx") Then
                            fileExtensionGood = True
                        End If

                        If Not fileExtensionGood Then
                            Logger.Debug(String.Format("Invalid FileExtension [{0}]", oAttachmentFile)) : Continue For
                        End If

                        Logger.Info(String.Format(" Working on Attachment [{0}]", aFile.SafeFileName))
                        Try

                            'Strips location info from file  
                            Dim oFilename As String = aFile.SafeFileName
                            ' Removes everything except word characters, dots, "@" and "-", so
                            ' "Rechnung (1).pdf" becomes "Rechnung1.pdf". An empty result falls
                            ' back to the original name.
                            oFilename = CleanInput(oFilename)

                            Logger.Debug(String.Format("oFilename [{0}]", oFilename))
                            If oFilename = String.Empty Then
                                oFilename = aFile.SafeFileName
                            End If

                            ' For example, with message id "a1@host" the file becomes
                            ' "<PATH_TEMP>\a1@host~Rechnung1.pdf". The id prefix keeps attachments
                            ' from different mails apart.
                            oAttachmentFileString = Path.Combine(ClassCurrent.PATH_TEMP, String.Format("{0}~{1}", ToFileName(ClassCurrent.CURRENT_MAIL_MESSAGE_ID), oFilename))
                            Logger.Debug(String.Format("oAttachmentFileString [{0}]", oAttachmentFileString))

                            ' An existing file of that name is not saved again. It is still
                            ' counted, but no new history rows are written for it.
                            If Not File.Exists(oAttachmentFileString) Then 'Dateiname muss einzigartig sein. Daher wird vorher geprüft ob es vorhanden ist.

                                'ATTENTION Message-ID e.g. "id@localhost.localdomain" : IMail00001930_2.tmp will not be saved beacuse of really weired chars in the filename
                                Logger.Debug(String.Format("Trying to save attachment [{0}]", oAttachmentFileString))
                                Try
                                    Dim oFI As System.IO.FileInfo
                                    Dim oFileLength As Long
                                    aFile.Save(oAttachmentFileString)
                                    oFI = New System.IO.FileInfo(oAttachmentFileString)
                                    oFileLength = oFI.Length
                                    ' Only a non-empty saved file is written to both history
                                    ' stores and counted.
                                    If oFileLength > 0 Then
                                        Logger.Info(String.Format("Attachment saved to [{0}]", oAttachmentFileString))
                                        INSERT_HISTORY_FB(ClassCurrent.CURRENT_MAIL_MESSAGE_ID, aFile.SafeFileName)
                                        INSERT_HISTORY_ATTMT_MSSQL(ClassCurrent.CURRENT_MAIL_MESSAGE_ID, aFile.SafeFileName)
                                        count_attach = count_attach + 1
                                    Else
                                        Logger.Warn("##!! oFileLenth for AttachmentObjects is 0 !!##")
                                        Try
                                            File.Delete(oAttachmentFileString)
                                        Catch ex As Exception
                                            Logger.Error(ex)
                                        End Try
                                        ' A zero-byte attachment flags the whole message, which
                                        ' makes this method return False and blocks deletion of
                                        ' the mail.
                                        ClassCurrent.MessageError = True
                                    End If


                                Catch ex As Exception
                                    Logger.Warn(String.Format("Error while saving attachment-name: {0} - AttachmentName: {1}", ex.Message, oAttachmentFileString))
                                    ClassCurrent.MessageError = True
                                End Try

                            Else
                                'ExecuteTextAction Insert wesentliche Infos UND Attachment-Info zu erzeugendem Objekt in DB(Laufzettel)
                                Logger.Info("EXATTMNT - Attachment (" & oAttachmentFileString & ") already existing!", False, "EXTRACT_ATTACHMENTS")
                                ' Counting the existing file keeps a re-run from triggering the
                                ' "no attachments" rejection mail.
                                count_attach = count_attach + 1
                            End If
                        Catch ex As Exception
                            Logger.Warn(String.Format("Error while creating and saving attachment-name: {0} - AttachmentName: {1}", ex.Message, oAttachmentFileString))
                            ClassCurrent.MessageError = True
                        End Try
                    Next
                Else
                    Logger.Warn(String.Format("If cause 2 EXTRACT_ATTACHMENTS: {0} not existing", ClassCurrent.CURRENT_TEMP_MAIL_PATH))
                End If
            Else
                Logger.Warn("EXTRACT_ATTACHMENTSIf cause 1: CURRENT_TEMP_MAIL_PATH is NOTHING")
            End If

            ' Written on every non-exception path, so it is 0 when the temp mail was missing or no
            ' attachment qualified.
            CURRENT_ATTMT_COUNT = count_attach
            If ClassCurrent.MessageError = True Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Logger.Error(ex)
            ClassCurrent.MessageError = True
            Return False
        End Try

    End Function


    Private Function CleanInput(strIn As String) As String
        ' Replace invalid characters with empty strings. 
        Try
            ' \w keeps letters, digits and underscore. Regex.Replace throws on a Nothing input,
            ' which leads to the String.Empty result.
            Return Regex.Replace(strIn, "[^\w\.@-]", "")
        Catch ex As Exception
            Logger.Error(ex)
            Return String.Empty
        End Try
    End Function

    Private Function RemoveCharacter(stringToCleanUp)
        ' Removes each character after the first one in the list below, that is # $ % & ' ( ) * +
        ' , - . / \ ~, from the argument. The argument is untyped and goes through ToString on
        ' every pass.
        Dim oPos As String = ""
        oPos = """#$%&'()*+,-./\~"
        Dim oChars As Char() = oPos.Take(16).ToArray()
        For i As Integer = 1 To oChars.Length - 1
            stringToCleanUp = stringToCleanUp.ToString.Replace(oChars(i), "")
        Next
        Return stringToCleanUp
    End Function

    Private Shared Function ToFileName(pName As String) As String
        ' Nothing gives "" instead of throwing. Backslashes are removed first; then splitting on
        ' the invalid file-name characters and joining the pieces drops those characters, so
        ' "a:b/c" becomes "abc".
        If pName Is Nothing Then
            Return String.Empty
        End If
        Return String.Join("", pName.Replace("\", "").Split(Path.GetInvalidFileNameChars()))
    End Function

    ''' <summary>
    ''' Nothing gives "". Otherwise single quotes are doubled, so "O'Neil" becomes "O''Neil", which
    ''' can sit inside a quoted SQL literal.
    ''' </summary>
    Private Shared Function SqlEscape(pValue As Object) As String
        If pValue Is Nothing Then
            Return String.Empty
        End If
        Return pValue.ToString().Replace("'", "''")
    End Function

    Private Function INSERT_HISTORY_MSSQL() As Boolean
        ' Writes one history row per mail, keyed by the stripped message id, and returns the
        ' Execute_non_Query result. When MessageError is set, nothing is written and False is
        ' returned.
        If Not ClassCurrent.MessageError Then
            ' The date is inserted in its default string form, inside quotes but not escaped, and
            ' PROFILE_ID is inserted unquoted as a number.
            Dim oSQL As String = "INSERT INTO TBEMLP_HISTORY " &
                "(WORK_PROCESS,EMAIL_MSGID,EMAIL_SUBJECT,EMAIL_DATE,EMAIL_BODY,EMAIL_SUBSTRING1,EMAIL_SUBSTRING2,EMAIL_FROM,PROFILE_ID) " &
                "VALUES " &
                $"('{SqlEscape(ClassCurrent.CURRENT_MAIL_PROCESS_NAME)}'," &
                $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_MESSAGE_ID)}'," &
                $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_SUBJECT)}'," &
                $"'{ClassCurrent.CURRENT_MAIL_MESSAGE.Date}'," &
                $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_BODY_ALL)}'," &
                $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_BODY_ANSWER1)}'," &
                $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_BODY_Substr2)}'," &
                $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_FROM)}'," &
                $"{ClassCurrent.CURRENT_PROFILE_GUID})"

            Return _DB_MSSQL.Execute_non_Query(oSQL, False)
        Else
            Logger.Info("! No INSERT_HISTORY as  MessageError = True")
            Return False
        End If

    End Function
    Private Function INSERT_HISTORY_FB(oGUID As String, ATTMT1 As String) As Boolean
        ' Called once per saved attachment, so each attachment adds its own row with the mail's
        ' body fields repeated.
        If IsNothing(_firebird) Then
            Logger.Info("INSERT_HISTORY_FB: _firebird is nothing ")
            Return False
        End If


        Try
            'write current email to db

            If Not ClassCurrent.MessageError Then
                ' When MessageError is set, the If is skipped and the function reaches its end,
                ' returning the default False.
                Dim oSQL As String = "INSERT INTO TBEDM_EMAIL_PROFILER_HISTORY " &
                    "(WORK_PROCESS,EMAIL_MSGID,EMAIL_FROM,EMAIL_SUBJECT,EMAIL_DATETIME,EMAIL_BODY,EMAIL_SUBSTRING1,EMAIL_SUBSTRING2,EMAIL_ATTMT1) " &
                    "VALUES " &
                    $"('{SqlEscape(ClassCurrent.CURRENT_MAIL_PROCESS_NAME)}'," &
                    $"'{SqlEscape(oGUID)}'," &
                    $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_FROM)}'," &
                    $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_SUBJECT)}'," &
                    $"'{ClassCurrent.CURRENT_MAIL_MESSAGE.Date}'," &
                    $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_BODY_ALL)}'," &
                    $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_BODY_ANSWER1)}'," &
                    $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_BODY_Substr2)}'," &
                    $"'{SqlEscape(ATTMT1)}')"

                ' Returns whatever the Firebird helper reports for the insert.
                Return _firebird.ExecuteNonQuery(oSQL)
            End If
        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function
    Private Function INSERT_HISTORY_ATTMT_MSSQL(oMSGID As String, ATTMT1 As String)
        ' Records one row per saved attachment. Unlike the main history row, it stores the
        ' original subject casing rather than the upper-cased copy.
        If IsNothing(_DB_MSSQL) Then
            Logger.Info("INSERT_HISTORY_FB: _DB_MSSQL is nothing ")
            Return False
        End If
        Try
            'write current email to db

            If Not ClassCurrent.MessageError Then
                ' The row has no answer or substring columns, only the body, sender, subject, date
                ' and attachment name.
                Dim oSQL As String = "INSERT INTO TBEMLP_HISTORY_ATTACHMENT " &
                    "(WORK_PROCESS,EMAIL_MSGID,EMAIL_FROM,EMAIL_SUBJECT,EMAIL_DATETIME,EMAIL_BODY,EMAIL_ATTMT) " &
                    "VALUES " &
                    $"('{SqlEscape(ClassCurrent.CURRENT_MAIL_PROCESS_NAME)}'," &
                    $"'{SqlEscape(oMSGID)}'," &
                    $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_FROM)}'," &
                    $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_MESSAGE.Subject)}'," &
                    $"'{ClassCurrent.CURRENT_MAIL_MESSAGE.Date}'," &
                    $"'{SqlEscape(ClassCurrent.CURRENT_MAIL_BODY_ALL)}'," &
                    $"'{SqlEscape(ATTMT1)}')"

                _DB_MSSQL.Execute_non_Query(oSQL, False)
            End If
        Catch ex As Exception
            Logger.Error(ex)
        End Try
    End Function
    Private Function EMAIL_DELETE(del As Boolean)
        ' Deletes only when the profile row allowed it and MessageError is still False. An error
        ' logs a warning, so the mail stays in the inbox.
        If del = True And ClassCurrent.MessageError = False Then
            ' Opens the IMAP connection with the mailbox settings held in ClassCurrent each time a
            ' mail is deleted.
            _limilab.InitIMAP(ClassCurrent.MAIL_SERVER, ClassCurrent.MAIL_PORT, ClassCurrent.MAIL_USER, ClassCurrent.MAIL_USER_PW, ClassCurrent.MAIL_INBOX_NAME)
            ' Passes the bracket-stripped message id, or the generated GUID when the mail had
            ' none.
            _limilab.DeleteMessageByUID(ClassCurrent.CURRENT_MAIL_MESSAGE_ID)
        Else
            If ClassCurrent.MessageError = True Then
                Logger.Warn(String.Format("Did not delete Message [{0}] as there was an MessageError!", ClassCurrent.CURRENT_MAIL_MESSAGE.MessageID))
            End If
        End If

    End Function

    Private Function WORK_POLL_STEPS() As Boolean
        ' Matches ANSWER1 against each step's keywords and runs the indexing steps of every
        ' matching step. If none match, it runs the direct-answer steps instead. It then writes
        ' the vector log and body substring to the document. An exception sets MessageError and
        ' returns False.
        Try
            _worked_email = False
            Dim sqlstatement As String
            Dim poll_step_found As Boolean = False

            'Walkthrough the different process steps
            For Each dr As DataRow In ClassCurrent.DT_STEPS.Rows
                ' Set on every pass, so after the loop these fields hold the last step row's
                ' values. The fallback query below relies on that.
                ClassCurrent.POLL_STEP_GUID = dr("GUID")
                ClassCurrent.POLL_STEP_PROCESS_ID = dr("PROCESS_ID")

                ClassCurrent.POLL_KEYWORDS = dr("KEYWORDS_BODY")      'KEYWORDS_BODY Field from TBEMLP_POLL_PROCESS_STEPS
                ' KEYWORDS_BODY is a ";"-separated list. For example, "JA;YES" gives two keywords.
                ClassCurrent.KEYWORDS_SPLIT = ClassCurrent.POLL_KEYWORDS.Split(";")

                'Keywords e.g. "DE" in Body and substringlength
                For Each oKeyword As String In ClassCurrent.KEYWORDS_SPLIT
                    'kann bei bedarf auch so formuliert werden: CURRENT_MAIL_BODY_ALL.ToUpper.Contains(oKeyword.ToUpper)
                    If ClassCurrent.CURRENT_MAIL_BODY_ANSWER1.ToUpper = oKeyword.ToUpper Then        'only check the first line of the mail for keywords 
                        ' The comparison is a case-insensitive equality with the whole first line,
                        ' so "yes" matches "YES" but "yes please" matches nothing.
                        _worked_email = True
                        Logger.Info(String.Format("Found Keyword '{0}' in MessageBody", oKeyword))
                        poll_step_found = True

                        ' STEP_ID is inserted unquoted from the step's GUID. Only active indexing
                        ' steps are loaded.
                        sqlstatement = String.Format("SELECT * FROM TBEMLP_POLL_INDEXING_STEPS WHERE STEP_ID = {0} AND ACTIVE = 1", ClassCurrent.POLL_STEP_GUID)
                        ClassCurrent.DT_INDEXING_STEPS = _DB_MSSQL.Return_Datatable(sqlstatement)

                        If ClassCurrent.DT_INDEXING_STEPS.Rows.Count > 0 Then
                            WORK_INDEXING_STEPS()
                        Else
                            Logger.Info("No Indexing Steps found?! - SQL: " & sqlstatement)
                        End If

                    End If
                Next

            Next

            ' The value logged here is the constant 0, not the answer text.
            If poll_step_found = False Then
                Logger.Info(String.Format("None of the keywords was found...Keyword after Regex is '{0}'", 0))
            End If

            If _worked_email = False And poll_step_found = False Then
                ' Uses the last step's GUID and only rows marked USE_FOR_DIRECT_ANSWER.
                sqlstatement = String.Format("SELECT * FROM TBEMLP_POLL_INDEXING_STEPS WHERE STEP_ID = {0} AND ACTIVE = 1 AND USE_FOR_DIRECT_ANSWER = 1", ClassCurrent.POLL_STEP_GUID)
                ClassCurrent.DT_INDEXING_STEPS = _DB_MSSQL.Return_Datatable(sqlstatement)

                If ClassCurrent.DT_INDEXING_STEPS.Rows.Count < 1 Then
                Else
                    Logger.Info("An index for direct answer was configured. Therefore it will be used...")
                End If

                ' Runs even when the query returned no rows; the loop in WORK_INDEXING_STEPS then
                ' does nothing.
                WORK_INDEXING_STEPS()
                _worked_email = True
            End If


            ' The vector-log index receives the current time and process name, for example
            ' "01.02.2024 10:00:00 - <process name>". And evaluates all three parts without
            ' short-circuiting.
            If Not IsNothing(ClassCurrent.WM_VECTOR_LOG) And Not IsDBNull(ClassCurrent.WM_VECTOR_LOG) And ClassCurrent.WM_VECTOR_LOG <> "" Then
                Dim oMsgErr As String = Date.Now.ToString & " - " & ClassCurrent.CURRENT_MAIL_PROCESS_NAME
                IndexFile(ClassCurrent.WM_VECTOR_LOG, oMsgErr, False)
            End If

            'IndexBodyProcess
            If Not ClassCurrent.CURRENT_MAIL_BODY_Substr2 = String.Empty And Not ClassCurrent.WM_IDX_BODY_TEXT = String.Empty Then
                ' Passes True so that the body substring is appended below any existing, different
                ' value of that index instead of replacing it.
                IndexFile(ClassCurrent.WM_IDX_BODY_TEXT, ClassCurrent.CURRENT_MAIL_BODY_Substr2, True)
            End If


            Return True

        Catch ex As Exception
            ClassCurrent.MessageError = True
            Logger.Error(ex)
            Return False
        End Try
    End Function

    Private Function WORK_INDEXING_STEPS()
        ' Writes every row's INDEXNAME and INDEXVALUE to the current document, only when _USE_WM
        ' is set. A DBNull value cannot be converted to String and ends in the catch, which flags
        ' MessageError.
        Try
            For Each dr As DataRow In ClassCurrent.DT_INDEXING_STEPS.Rows
                Dim oIdxName As String = dr("INDEXNAME")
                Dim oIdxValue As String = dr("INDEXVALUE")
                If _USE_WM = True Then IndexFile(oIdxName, oIdxValue, False)
            Next
        Catch ex As Exception
            ClassCurrent.MessageError = True
            Logger.Error(ex)
            Return False
        End Try
    End Function


#Region "Windream-Functions"
    ''' <summary>
    ''' Writes one value into one index of CURRENT_WM_DOC, which GET_WMDOC_INFO must have set, and
    ''' returns the RunIndexing result. The value may first be merged with the current value and is
    ''' passed through GetVektorArray. The return type is undeclared, so the Boolean comes back as
    ''' an Object.
    ''' </summary>
    Private Function IndexFile(oidxname As String, oidxvalue As String, ByVal oConcat_act_Value As Boolean)

        Dim idxNameArray() As String
        ReDim Preserve idxNameArray(0)
        idxNameArray(0) = oidxname

        Dim idxValueArray() As String

        'Read current value from index to oAct_Value
        If oConcat_act_Value = True Then
            ' Concatenation mode reads the index's current value from the document first.
            Dim oAct_Value = _windream_index.GetValueforIndex_WMFile(ClassCurrent.CURRENT_WM_DOC, oidxname)

            'check if act_value is nothing. if not: prepend act_value - if not equally to oidxvalue:
            If Not IsNothing(oAct_Value) Then
                If oAct_Value.ToString.Length > 0 Then
                    ' Appends only when the old value is non-empty and different. "A" plus "B"
                    ' gives "A" CRLF "B", while "A" plus "A" stays "A".
                    If oAct_Value <> oidxvalue Then
                        oidxvalue = oAct_Value & vbCrLf & oidxvalue
                    End If
                End If
            End If
        End If

        Dim oValArray(0) As Object
        oValArray(0) = oidxvalue
        ' The helper shapes the value for the named index, passing the single new value as an
        ' array.
        Dim arrValue As Object() = _windream_index.GetVektorArray(ClassCurrent.CURRENT_WM_DOC, oidxname, oValArray, True)

        ' The returned objects are copied into a String array for RunIndexing. When the helper
        ' returns Nothing, the plain value is sent as a one-element array instead.
        If Not arrValue Is Nothing Then
            ReDim idxValueArray(arrValue.Length - 1)
            Array.Copy(arrValue, idxValueArray, arrValue.Length)
            If idxValueArray Is Nothing Then
                Logger.Warn(String.Format("arrValue from vektor for index {0} is nothing! Value: {1} - no indexing!", oidxname, oidxvalue))
                Logger.Info(String.Format("arrValue from vektor for index {0} is nothing! Value: {1} - no indexing!", oidxname, oidxvalue))
                Return False
            End If
        Else
            ReDim idxValueArray(0)
            idxValueArray(0) = oidxvalue
        End If

        If Not idxValueArray Is Nothing Then
            ' A single index name is paired with the value array and the object type stored from
            ' the poll-process row.
            Return _windream_index.RunIndexing(ClassCurrent.CURRENT_WM_DOC, idxNameArray, idxValueArray, ClassCurrent.WM_OBJEKTTYPE)
        Else
            Logger.Warn(String.Format("arrValue for index {0} is nothing! Value: {1} - no indexing!", oidxname, oidxvalue))
            Logger.Info(String.Format("arrValue for index {0} is nothing! Value: {1} - no indexing!", oidxname, oidxvalue))
            Return False
        End If

    End Function

    Private Function GET_WMDOC_INFO()
        ' Resolves a document from the subject's [DID#n] tag and sets CURRENT_DOC_ID,
        ' CURRENT_DOC_PATH and CURRENT_WM_DOC. Returns True only when the BaseAttributes lookup
        ' finds exactly one row and the object can be opened by path. CURRENT_WM_DOC is reset to
        ' Nothing before opening, so a failed open leaves no document from a previous mail.
        Try

            ' Get the DocID from the email subject via regex :
            Dim oDocID As Object = REGEX_CHECK_DOC_ID(ClassCurrent.CURRENT_MAIL_SUBJECT.Replace("10636", "133092").Replace("10644", "133092"))  'The subject now contains DocID in squarebrackets.
            ' REGEX_CHECK_DOC_ID returns Nothing only when it throws. With no match it returns an
            ' empty string, which passes this check. Before matching, the two fixed numbers 10636
            ' and 10644 in the subject are replaced by 133092.
            If Not IsNothing(oDocID) Then

                'SQL-Statement in order to get all information to the DocumentID for processing with Windream-Functions

                Dim oDT_BASE_ATTR As DataTable = _DB_MSSQL.Return_DatatableCS("SELECT * FROM BaseAttributes WHERE dwDocID = " & oDocID, ClassCurrent.WM_CON_STRING)
                ' oDocID contains only the digits captured by the regex, so it is appended to the
                ' query unquoted. The query runs against WM_CON_STRING.
                If Not IsNothing(oDT_BASE_ATTR) Then
                    If oDT_BASE_ATTR.Rows.Count = 1 Then
                        'Set the current Doc-GUID , fetch the current Path of the DocID and save them for later processing....
                        ClassCurrent.CURRENT_DOC_ID = CInt(oDocID)
                        ' The SQL function builds the file path from the document id and the
                        ' configured drive letter.
                        Dim oQueryPath = $"Select[dbo].[FNDD_GET_WINDREAM_FILE_PATH]({ClassCurrent.CURRENT_DOC_ID},'{ClassCurrent.WM_DRIVE}')"
                        ClassCurrent.CURRENT_DOC_PATH = _DB_MSSQL.Execute_Scalar(oQueryPath)
                        Logger.Debug("CURRENT_DOC_PATH is: " & ClassCurrent.CURRENT_DOC_PATH)
                        ClassCurrent.CURRENT_WM_DOC = Nothing

                        ' Lower-cases the path and removes the drive prefix, the
                        ' "\\windream\objects" share part and any "w:". With drive "W",
                        ' "W:\Projects\A.pdf" becomes "\projects\a.pdf".
                        Dim oWMNormpath As String = ClassCurrent.CURRENT_DOC_PATH.ToLower().Replace(ClassCurrent.WM_DRIVE.ToLower() + ":", "")
                        oWMNormpath = oWMNormpath.Replace("\\windream\objects", "")
                        oWMNormpath = oWMNormpath.Replace("w:", "")

                        Logger.Debug("oWMNormpath is: " & oWMNormpath)
                        Try
                            ' Opens the document through the shared session held by
                            ' clsWindream_allgemein. A path that cannot be resolved raises an
                            ' exception, which is caught and returns False.
                            Dim oCurrentWMDOC As WMLib.WMObject = clsWindream_allgemein.oWMSession.GetWMObjectByPath(WMLib.WMEntity.WMEntityDocument, oWMNormpath)
                            ClassCurrent.CURRENT_WM_DOC = oCurrentWMDOC
                            Return True
                        Catch ex As Exception
                            Logger.Warn("error while creating WMObject in (GET_DOC_INFO): " & ex.Message)
                            Logger.Warn("oWMNormpath: " & oWMNormpath)
                            Return False
                        End Try

                    Else
                        Logger.Warn("No record found for dwDocID " & oDocID)
                        Return False
                    End If
                Else
                    Logger.Warn("DT_BASE_ATTR is nothing")
                    Return False
                End If
            Else
                Logger.Warn("Could not get a DOC-ID via regex!")
                Return False
            End If

        Catch ex As Exception
            Logger.Error(ex)
            ClassCurrent.MessageError = True
            Return False
        End Try
    End Function
    Public Function REGEX_CHECK_DOC_ID(SearchString As String)
        ' The pattern matches a tag such as "[DID#1234]" and captures the digits "1234". The
        ' subject is upper-cased beforehand, so the literal "DID" matches.
        Try
            ' [DID#1234]
            'Extract DOC-ID from [DID#1234]
            Dim ORegexExpression As New Regex("\[DID#{1}([0-9]+)]{1}")
            Logger.Debug("REGEX_String before replacing: '" & SearchString & "'")
            Dim oMatchCollection As MatchCollection = ORegexExpression.Matches(SearchString)
            Dim oDocumentId As String = ""
            For Each match As Match In oMatchCollection
                ' Every match overwrites the previous one, so with several tags the last one wins.
                ' "[DID#1][DID#2]" returns "2".
                oDocumentId = match.Groups(1).Value
                Logger.Debug(String.Format("Found Regex(0) {0} in SearchString", match.Groups(0).Value))
                Logger.Debug(String.Format("Found Regex(1) {0} in SearchString", match.Groups(1).Value))
            Next

            ' No match returns "", not Nothing. Only an exception returns Nothing, after setting
            ' MessageError.
            Return oDocumentId
        Catch ex As Exception
            ClassCurrent.MessageError = True
            Logger.Error(ex)
            Return Nothing
        End Try
    End Function

#End Region

End Class
