''' <summary>Easy-approval answer mails worked into the windream stand-in.</summary>
Public Class ApprovalTests
	Private ReadOnly Profile As Integer

	Public Sub New()
		Reset()
		Profile = AddProfile("Freigabe", AddAccount(MailPassword))
		Dim oProcess = AddProcess(Profile, "ProcessManager", DeleteMail:=1)
		Sql("INSERT INTO TBEMLP_POLL_STEPS (PROCESS_ID, KEYWORDS_BODY) VALUES (?, 'Ja;Freigabe')", oProcess)
		Sql("INSERT INTO TBEMLP_POLL_INDEXING_STEPS (STEP_ID, INDEXNAME, INDEXVALUE) VALUES (?, 'Status', 'Freigegeben')", Sql("SELECT MAX(GUID) FROM TBEMLP_POLL_STEPS"))
		Sql("INSERT INTO TBEMLP_POLL_STEPS (PROCESS_ID, KEYWORDS_BODY) VALUES (?, 'Nein')", oProcess)
		Dim oNein = Sql("SELECT MAX(GUID) FROM TBEMLP_POLL_STEPS")
		Sql("INSERT INTO TBEMLP_POLL_INDEXING_STEPS (STEP_ID, INDEXNAME, INDEXVALUE) VALUES (?, 'Status', 'Abgelehnt')", oNein)
		Sql("INSERT INTO TBEMLP_POLL_STEPS (PROCESS_ID, KEYWORDS_BODY) VALUES (?, 'Rueckfrage')", oProcess)
		Sql("INSERT INTO TBEMLP_POLL_INDEXING_STEPS (STEP_ID, INDEXNAME, INDEXVALUE, USE_FOR_DIRECT_ANSWER) VALUES (?, 'Status', 'Direktantwort', 1)", Sql("SELECT MAX(GUID) FROM TBEMLP_POLL_STEPS"))
		Sql("INSERT INTO TBDD_FUNCTION_REGEX (FUNCTION_NAME, REGEX) VALUES ('EMAIL_PROFILER - RemoveHTMLText', '<[^>]+>')")
		Sql("INSERT INTO TBDD_FUNCTION_REGEX (FUNCTION_NAME, REGEX) VALUES ('EMAIL_PROFILER - RemoveHTMLText1', '&nbsp;')")
		Sql("INSERT INTO BaseAttributes (dwDocID, szLongPath) VALUES (5, '\Rechnungen\R1.pdf')")
	End Sub

	<Fact>
	Public Sub ApprovalAnswer_IndexesTheDocumentAndDeletesTheMail()
		SendMail("[PROCESSMANAGER][EA] Freigabe Rechnung [DID#5]", "Ja" & vbCrLf & "Passt so" & vbCrLf & "Danke" & vbCrLf & "## Signatur")

		NewWorker(UseWM:=True).Start_WorkingProfiles()

		Assert.Equal("Freigegeben", StoreValue("\Rechnungen\R1.pdf", "Status").Value)
		Assert.Equal("Passt so" & vbCrLf & "Danke", StoreValue("\Rechnungen\R1.pdf", "Bemerkung").Value)
		Dim oLog = StoreValue("\Rechnungen\R1.pdf", "Protokoll").Elements("item").Single().Value
		Assert.EndsWith(" - DD EasyApproval via Mail", oLog)
		Assert.Empty(InboxIds())
		Assert.IsType(Of DateTime)(Sql("SELECT LAST_TICK FROM TBEMLP_POLL_PROFILES WHERE GUID = ?", Profile))
	End Sub

	<Fact>
	Public Sub UnknownAnswer_FallsBackToTheDirectAnswerIndex()
		SendMail("[PROCESSMANAGER][EA] Rueckfrage [DID#5]", "Vielleicht" & vbCrLf & "Bitte anrufen")

		NewWorker(UseWM:=True).Start_WorkingProfiles()

		Assert.Equal("Direktantwort", StoreValue("\Rechnungen\R1.pdf", "Status").Value)
		Assert.Equal("Bitte anrufen", StoreValue("\Rechnungen\R1.pdf", "Bemerkung").Value)
	End Sub

	<Fact>
	Public Sub ExtractBody_CleansHtmlTakesAnswerAndStopsAtLengthOrMarker()
		Dim oMessageId = SendMail("[PROCESSMANAGER][EA] Ablehnung [DID#5]", "<p>Nein:</p>" & vbCrLf & vbCrLf & "Zeile&nbsp;zwei" & vbCrLf & "<b>Zeile drei</b>" & vbCrLf &
			"Zeile vier ist fuer die Grenze zu lang" & vbCrLf & "Zeile fuenf")
		Sql("UPDATE TBEMLP_POLL_PROCESS SET DELETE_MAIL = 0")

		NewWorker(UseWM:=True).Start_WorkingProfiles()

		Assert.Equal("Nein", ClassCurrent.CURRENT_MAIL_BODY_ANSWER1)
		Assert.Equal("Zeilezwei" & vbCrLf & "Zeile drei", ClassCurrent.CURRENT_MAIL_BODY_Substr2)
		Assert.Equal("Abgelehnt", StoreValue("\Rechnungen\R1.pdf", "Status").Value)
		Assert.Equal({oMessageId}, InboxIds())

		SendMail("[PROCESSMANAGER][EA] Nachtrag [DID#5]", "Nein" & vbCrLf & "Erste" & vbCrLf & "##Ende" & vbCrLf & "Danach")
		NewWorker(UseWM:=True).Start_WorkingProfiles()

		Assert.Equal("Zeilezwei" & vbCrLf & "Zeile drei" & vbCrLf & "Erste", StoreValue("\Rechnungen\R1.pdf", "Bemerkung").Value)
	End Sub
End Class
