''' <summary>Polling passes of clsWorker and the mails clsWorkEmail works.</summary>
Public Class WorkerTests
	''' <summary>
	''' xUnit makes a new instance per fact, so Reset runs before every test.
	''' </summary>
	Public Sub New()
		Reset()
	End Sub

	<Fact>
	Public Sub PollAllActiveProfiles_WorksMailsInSequenceAndStampsTicks()
		Dim oEncrypted = New clsEncryption("ENCRYPTION_KEY_PLACEHOLDER", NewLog()).EncryptData(MailPassword)
		Dim oAccount = AddAccount(oEncrypted)
		Dim oSecond = AddProfile("Zweites", oAccount, 2)
		Dim oFirst = AddProfile("Erstes", oAccount, 1)
		Dim oInactive = AddProfile("Inaktiv", oAccount, 0, 0)
		For Each oProfile In {oFirst, oSecond, oInactive}
			AddProcess(oProfile, "Attachment Sniffer")
		Next
		Dim oMessageId = SendMail("Rechnung 4711", "Anbei", "rechnung.pdf")

		NewWorker().Start_WorkingProfiles()

		' Only one history row exists: the first profile fetched the mail and the second found
		' nothing left.
		Assert.Equal(oFirst, Sql("SELECT PROFILE_ID FROM TBEMLP_HISTORY WHERE EMAIL_MSGID = ?", oMessageId))
		Assert.Equal(1, Table("SELECT * FROM TBEMLP_HISTORY").Rows.Count)
		Assert.Equal(2, Sql("SELECT COUNT(*) FROM TBEMLP_POLL_PROFILES WHERE LAST_TICK IS NOT NULL AND ACTIVE = 1"))
		Assert.IsType(Of DBNull)(Sql("SELECT LAST_TICK FROM TBEMLP_POLL_PROFILES WHERE GUID = ?", oInactive))
		Assert.IsType(Of DateTime)(Sql("SELECT LAST_TICK FROM TBEMLP_CONFIG WHERE GUID = 1"))
		Assert.All(ClassCurrent.TEMP_FILES, Sub(f) Assert.False(File.Exists(f)))
		Assert.NotEmpty(ClassCurrent.TEMP_FILES)
	End Sub

	<Fact>
	Public Sub PollOneProfileByGuid_WorksItEvenWhenInactive()
		Dim oAccount = AddAccount(MailPassword)
		Dim oActive = AddProfile("Aktiv", oAccount)
		Dim oChosen = AddProfile("Gewaehlt", oAccount, 0, 0)
		AddProcess(oActive, "Attachment Sniffer")
		Sql("UPDATE TBEMLP_POLL_PROCESS SET COPY_2_HDD = 0 WHERE GUID = ?", AddProcess(oChosen, "ZugFeRD-Parser"))
		Dim oMessageId = SendMail("Beleg", "Text", "beleg.pdf")

		' A worker given a profile GUID polls only that profile, even though it is inactive. The
		' active profile stays without a tick.
		NewWorker(oChosen).Start_WorkingProfiles()

		Assert.Equal("ZugFeRD-Parser", Sql("SELECT WORK_PROCESS FROM TBEMLP_HISTORY WHERE EMAIL_MSGID = ?", oMessageId))
		Assert.IsType(Of DateTime)(Sql("SELECT LAST_TICK FROM TBEMLP_POLL_PROFILES WHERE GUID = ?", oChosen))
		Assert.IsType(Of DBNull)(Sql("SELECT LAST_TICK FROM TBEMLP_POLL_PROFILES WHERE GUID = ?", oActive))
	End Sub

	<Fact>
	Public Sub LocalEmlFile_IsWorkedWithoutTouchingTheMailbox()
		Dim oProfile = AddProfile("Lokal", AddAccount("falsches Passwort"))
		Sql("UPDATE TBEMLP_POLL_PROCESS SET DELETE_MAIL = 1 WHERE GUID = ?", AddProcess(oProfile, "Attachment Sniffer"))
		Dim oMessage = NewMail("Lokale Mail", "Text", "lokal.pdf")
		Dim oEml = Path.Combine(Root, "lokal.eml")
		oMessage.WriteTo(oEml)
		Using oClient As New Net.Imap.ImapClient()
			oClient.Connect("127.0.0.1", 10143, Security.SecureSocketOptions.None)
			oClient.Authenticate(MailUser, MailPassword)
			oClient.Inbox.Append(oMessage)
		End Using

		' The mail is read from the .eml file only. It stays in the inbox despite DELETE_MAIL = 1,
		' no IMAP fetch is logged, and the wrong account password would otherwise have failed a
		' login.
		NewWorker(LocalEml:=oEml).Debug_Local_Email()

		Assert.Equal("lokal.pdf", Sql("SELECT EMAIL_ATTMT FROM TBEMLP_HISTORY_ATTACHMENT WHERE EMAIL_MSGID = ?", oMessage.MessageId))
		Assert.Equal({oMessage.MessageId}, InboxIds())
		Assert.DoesNotContain("IMAP-Abruf", LogText())
	End Sub

	<Fact>
	Public Sub AttachmentMail_SavesMailAndDocumentsAndWritesHistory()
		AddSniffer()
		Sql("UPDATE TBEMLP_POLL_PROCESS SET DELETE_MAIL = 1")
		' The pdf and the upper-case XLSX are kept, while notiz.txt is dropped, so the extension
		' check ignores case.
		Dim oMessageId = SendMail("Rechnung Mai", "Im Anhang", "rechnung.pdf", "LISTE.XLSX", "notiz.txt")

		NewWorker().Start_WorkingProfiles()

		' The original is saved as original\<msgid>.eml and each kept attachment as
		' temp\<msgid>~<name>.
		Assert.True(File.Exists(Path.Combine(Root, "original", oMessageId & ".eml")))
		Assert.Equal("Inhalt von rechnung.pdf", File.ReadAllText(Path.Combine(Root, "temp", oMessageId & "~rechnung.pdf")))
		Assert.True(File.Exists(Path.Combine(Root, "temp", oMessageId & "~LISTE.XLSX")))
		Assert.False(File.Exists(Path.Combine(Root, "temp", oMessageId & "~notiz.txt")))
		Dim oAttachments = Table("SELECT EMAIL_ATTMT, EMAIL_SUBJECT FROM TBEMLP_HISTORY_ATTACHMENT WHERE EMAIL_MSGID = ? ORDER BY EMAIL_ATTMT", oMessageId)
		Assert.Equal({"LISTE.XLSX", "rechnung.pdf"}, oAttachments.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
		Assert.Equal("Rechnung Mai", oAttachments.Rows(0)(1))
		' Each kept attachment also adds one row to the Firebird history table.
		Assert.Equal(2, CInt(Firebird("SELECT COUNT(*) FROM TBEDM_EMAIL_PROFILER_HISTORY WHERE EMAIL_MSGID = '" & oMessageId & "'")))
		Assert.Equal("RECHNUNG MAI", Sql("SELECT EMAIL_SUBJECT FROM TBEMLP_HISTORY WHERE EMAIL_MSGID = ?", oMessageId))
		Assert.Equal(0, Sql("SELECT COUNT(*) FROM TBEMLP_EMAIL_OUT"))
		Assert.Empty(Table("SELECT * FROM TBEMLP_POLL_PROFILES WHERE LAST_TICK IS NULL").Rows)
		' DELETE_MAIL = 1 removes the mail from the inbox after it is worked.
		Assert.Empty(InboxIds())
	End Sub

	<Fact>
	Public Sub MailWithoutDocuments_QueuesRejection()
		AddSniffer()
		' A mail with only a png counts as having no documents. One rejection is queued, linked to
		' the history GUID and the message id and addressed to the sender, and its body quotes the
		' upper-cased subject.
		Dim oMessageId = SendMail("Nur Text", "Kein Anhang", "bild.png")

		NewWorker().Start_WorkingProfiles()

		Dim oOut = Table("SELECT * FROM TBEMLP_EMAIL_OUT").Rows
		Assert.Equal(1, oOut.Count)
		Assert.Equal(Sql("SELECT GUID FROM TBEMLP_HISTORY WHERE EMAIL_MSGID = ?", oMessageId), oOut(0)("REFERENCE_ID"))
		Assert.Equal(oMessageId, oOut(0)("REFERENCE_STRING"))
		Assert.Equal("absender@test.local", oOut(0)("EMAIL_ADRESS"))
		Assert.Equal(Settings.PraefixSubject & " - Beleg abgelehnt", oOut(0)("EMAIL_SUBJ"))
		Assert.Contains("Der Betreff der Original-Email war: <em>NUR TEXT</em>", CStr(oOut(0)("EMAIL_BODY")))
		Assert.Contains("Ihre Email enthielt keine Dokumente.", CStr(oOut(0)("EMAIL_BODY")))
		Assert.Equal("No Attachments", oOut(0)("COMMENT"))
		Assert.Equal(Settings.EmailAccountID, oOut(0)("SENDING_PROFILE"))
	End Sub

	<Fact>
	Public Sub WorkEmailMessageLimi_WorksAMailHandedIn()
		Dim oProfile = AddSniffer()
		' WorkEmailMessageLimi reads the profile and the process table from shared ClassCurrent
		' state, so both must be set before it is called directly.
		ClassCurrent.CURRENT_PROFILE_GUID = oProfile
		ClassCurrent.DT_POLL_PROCESS = Table("SELECT * FROM TBEMLP_POLL_PROCESS")
		Dim oEml = Path.Combine(Root, "limi.eml")
		Dim oMail = NewMail("Limi", "Text", "a.docx")
		oMail.WriteTo(oEml)
		Dim oWorkEmail As New clsWorkEmail(NewLog(), Settings.ConStr, "", "", "", "", False, 1)

		Assert.True(oWorkEmail.WorkEmailMessageLimi(New Limilabs.Mail.MailBuilder().CreateFromEmlFile(oEml)))

		Assert.Equal("a.docx", Sql("SELECT EMAIL_ATTMT FROM TBEMLP_HISTORY_ATTACHMENT WHERE EMAIL_MSGID = ?", oMail.MessageId))
		Assert.Equal(oProfile, Sql("SELECT PROFILE_ID FROM TBEMLP_HISTORY"))
		' Mails whose subject starts with [PROCESSMANAGER] and have no attachment still return
		' True, through both entry points.
		Assert.True(oWorkEmail.WorkEmailMessageLimi(New Limilabs.Mail.MimeMail(NewMail("[PROCESSMANAGER] Info", "Text"))))
		Assert.True(oWorkEmail.WorkEmailMessage(New Limilabs.Mail.MimeMail(NewMail("[PROCESSMANAGER] Info", "Text"))))
	End Sub

	<Fact>
	Public Sub RegexCheckDocId_TakesTheDigitsOfDidTag()
		Dim oWorkEmail As New clsWorkEmail(NewLog(), Settings.ConStr, "", "", "", "", False, 1)
		' Returns the digits that follow "DID#" inside brackets. A tag without digits or without
		' "#" gives an empty string.
		Assert.Equal("4711", oWorkEmail.REGEX_CHECK_DOC_ID("[PROCESSMANAGER][EA] Freigabe [DID#4711]"))
		Assert.Equal("", oWorkEmail.REGEX_CHECK_DOC_ID("Freigabe [DID#] [DID4711]"))
	End Sub

	<Fact>
	Public Sub SkippedProfiles_NoActiveProcessOrNoSingleAccount()
		Dim oAccount = AddAccount(MailPassword)
		Dim oNoProcess = AddProfile("Ohne Prozess", oAccount)
		Sql("UPDATE TBEMLP_POLL_PROCESS SET ACTIVE = 0 WHERE GUID = ?", AddProcess(oNoProcess, "Attachment Sniffer"))
		Dim oInactiveAccount = AddProfile("Konto inaktiv", AddAccount(MailPassword))
		Sql("UPDATE TBDD_EMAIL_ACCOUNT SET ACTIVE = 0 WHERE GUID = ?", Sql("SELECT MAX(GUID) FROM TBDD_EMAIL_ACCOUNT"))
		AddProcess(oInactiveAccount, "Attachment Sniffer")
		Dim oMessageId = SendMail("Bleibt liegen", "Text", "a.pdf")

		NewWorker().Start_WorkingProfiles()

		Assert.Equal(0, Sql("SELECT COUNT(*) FROM TBEMLP_POLL_PROFILES WHERE LAST_TICK IS NOT NULL"))
		Assert.Equal(0, Sql("SELECT COUNT(*) FROM TBEMLP_HISTORY"))
		Assert.IsType(Of DateTime)(Sql("SELECT LAST_TICK FROM TBEMLP_CONFIG WHERE GUID = 1"))
	End Sub

	<Fact>
	Public Sub FetchedMail_IsNotFetchedAgainByTheNextPass()
		AddSniffer()
		SendMail("Einmal", "Text", "a.pdf")
		Dim oWorker = NewWorker()

		' A second pass of the same worker does not fetch the worked mail again.
		oWorker.Start_WorkingProfiles()
		oWorker.Start_WorkingProfiles()

		Assert.Equal(1, Sql("SELECT COUNT(*) FROM TBEMLP_HISTORY"))
	End Sub

	<Fact>
	Public Sub WrongMailboxPassword_FetchFailsAndTickIsStillStamped()
		' With a wrong mailbox password the fetch fails and is logged under "IMAP-Abruf", but the
		' profile tick is stamped anyway.
		Dim oProfile = AddSniffer(Password:="falsch")
		SendMail("Nicht abgeholt", "Text", "a.pdf")

		NewWorker().Start_WorkingProfiles()

		Assert.Equal(0, Sql("SELECT COUNT(*) FROM TBEMLP_HISTORY"))
		Assert.IsType(Of DateTime)(Sql("SELECT LAST_TICK FROM TBEMLP_POLL_PROFILES WHERE GUID = ?", oProfile))
		Assert.Contains("IMAP-Abruf", LogText())
	End Sub

	<Fact>
	Public Sub WrongConnectionString_EndsThePassWithoutThrowing()
		AddSniffer()

		' With a wrong database password the pass ends without an exception, logs the connection
		' error and leaves the config tick unset.
		NewWorker(ConStr:=Settings.ConStr.Replace("Pwd=emlp", "Pwd=falsch")).Start_WorkingProfiles()

		Assert.IsType(Of DBNull)(Sql("SELECT LAST_TICK FROM TBEMLP_CONFIG WHERE GUID = 1"))
		Assert.Contains("Datenbankverbindung konnte nicht hergestellt werden", LogText())
	End Sub

	<Fact>
	Public Sub Encryption_RoundTripsAndRejectsForeignText()
		' Decrypting with the same key restores the text. Another key does not, and input that is
		' not base64 gives Nothing.
		Dim oEncryption As New clsEncryption("Schluessel", NewLog())
		Dim oCipher = oEncryption.EncryptData("Geheim123")
		Assert.NotEqual("Geheim123", oCipher)
		Assert.Equal("Geheim123", oEncryption.DecryptData(oCipher))
		Assert.NotEqual("Geheim123", New clsEncryption("Anderer", NewLog()).DecryptData(oCipher))
		Assert.Null(oEncryption.DecryptData("kein base64!"))
	End Sub
End Class
