<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: the local servers started by stubs/servers.sh (database, mailbox, Firebird) and the
''' windream stand-in's store file. The servers are reached through the program's own settings.
''' </summary>
Module TestEnvironment
	Public ReadOnly Settings As Global.SelviRex.EMLProfiler.My.MySettings = Global.SelviRex.EMLProfiler.My.MySettings.Default
	Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "emlp-tests")
	Public ReadOnly StoreFile As String = Path.Combine(Root, "windream.xml")
	Public ReadOnly LogFolder As String = Path.Combine(Root, "Log")
	Public Const MailUser As String = "emlp@localhost"
	Public Const MailPassword As String = "emlp"

	Public Const StoreXml As String = "<windream server='wmtest'>
		<index name='Status' type='1'/><index name='Bemerkung' type='1'/><index name='Anzahl' type='2'/>
		<index name='Betrag' type='3'/><index name='Geprueft' type='4'/><index name='Datum' type='5'/>
		<index name='Protokoll' type='4097'/><index name='Nummern' type='4098'/><index name='Werte' type='4099'/><index name='Schlagworte' type='4097'/>
		<objecttype name='Rechnung'><index name='Status'/><index name='Bemerkung'/><index name='Protokoll'/></objecttype>
		<objecttype name='Annotation'/><objecttype name='Vertrag'><index name='Datum'/></objecttype>
		<choicelist name='Status'><item>offen</item><item>Freigegeben</item></choicelist>
		<document path='\Rechnungen\R1.pdf' objecttype='Rechnung'><value index='Status'>offen</value></document>
		<document path='\Rechnungen\R2.pdf' objecttype='Rechnung' locked='true'/>
		<document path='\Vertraege\V1.pdf' objecttype='Vertrag'><value index='Protokoll'><item>A</item></value></document>
	</windream>"

	''' <summary>Empties the tables, the inbox, the folders and the Firebird history; writes a new store.</summary>
	Public Sub Reset()
		Environment.SetEnvironmentVariable("WM_STORE", StoreFile)
		If Directory.Exists(Root) Then Directory.Delete(Root, True)
		Directory.CreateDirectory(Path.Combine(Root, "original"))
		Directory.CreateDirectory(Path.Combine(Root, "temp"))
		XElement.Parse(StoreXml).Save(StoreFile)
		For Each oTable In {"TBEMLP_POLL_PROFILES", "TBDD_EMAIL_ACCOUNT", "TBEMLP_POLL_PROCESS", "TBEMLP_POLL_STEPS", "TBEMLP_POLL_INDEXING_STEPS",
				"TBEMLP_HISTORY", "TBEMLP_HISTORY_ATTACHMENT", "TBEMLP_EMAIL_OUT", "TBDD_FUNCTION_REGEX", "BaseAttributes"}
			Sql("DELETE FROM " & oTable)
		Next
		Sql("UPDATE TBEMLP_CONFIG SET LAST_TICK = NULL")
		Firebird("DELETE FROM TBEDM_EMAIL_PROFILER_HISTORY")
		Using oClient = Imap()
			oClient.Inbox.Open(FolderAccess.ReadWrite)
			If oClient.Inbox.Count > 0 Then oClient.Inbox.AddFlags(oClient.Inbox.Search(Search.SearchQuery.All), MessageFlags.Deleted, True)
			oClient.Inbox.Expunge()
		End Using
	End Sub

	Public Function NewLog() As Global.SelviRex.Modules.Logging.LogConfig
		Return New Global.SelviRex.Modules.Logging.LogConfig(LogFolder, True)
	End Function

	Public Function LogText() As String
		Return String.Join("", Directory.GetFiles(LogFolder).Select(Function(f) File.ReadAllText(f)))
	End Function

	''' <summary>The worker as the start builds it.</summary>
	Public Function NewWorker(Optional ProfileId As Integer = 0, Optional UseWM As Boolean = False, Optional ConStr As String = Nothing, Optional LocalEml As String = "") As clsWorker
		ClassCurrent.WM_DRIVE = Settings.WM_DRIVE
		ClassCurrent.WM_CON_STRING = Settings.WM_CON_STRING
		Return New clsWorker(NewLog(), If(ConStr, Settings.ConStr), ProfileId, Settings.FB_DATASOURCE, Settings.FB_DATABASE, Settings.FB_USER, Settings.FB_PW,
			UseWM, Settings.EmailAccountID, LocalEml)
	End Function

	Public Function Sql(Statement As String, ParamArray Values As Object()) As Object
		Using oConnection As New Odbc.OdbcConnection(Settings.ConStr)
			oConnection.Open()
			Using oCommand As New Odbc.OdbcCommand(Statement, oConnection)
				For Each oValue In Values
					oCommand.Parameters.AddWithValue("p" & oCommand.Parameters.Count, oValue)
				Next
				Return oCommand.ExecuteScalar()
			End Using
		End Using
	End Function

	Public Function Table(Statement As String, ParamArray Values As Object()) As DataTable
		Dim oTable As New DataTable
		Using oAdapter As New Odbc.OdbcDataAdapter(Statement, Settings.ConStr)
			For Each oValue In Values
				oAdapter.SelectCommand.Parameters.AddWithValue("p" & oAdapter.SelectCommand.Parameters.Count, oValue)
			Next
			oAdapter.Fill(oTable)
		End Using
		Return oTable
	End Function

	Public Function Firebird(Statement As String) As Object
		Dim oBuilder As New FirebirdSql.Data.FirebirdClient.FbConnectionStringBuilder With {
			.DataSource = Settings.FB_DATASOURCE, .Database = Settings.FB_DATABASE, .UserID = Settings.FB_USER, .Password = Settings.FB_PW, .Charset = "UTF8"}
		Using oConnection As New FirebirdSql.Data.FirebirdClient.FbConnection(oBuilder.ConnectionString)
			oConnection.Open()
			Using oCommand As New FirebirdSql.Data.FirebirdClient.FbCommand(Statement, oConnection)
				Return oCommand.ExecuteScalar()
			End Using
		End Using
	End Function

	Public Function AddAccount(Password As String) As Integer
		Sql("INSERT INTO TBDD_EMAIL_ACCOUNT (EMAIL_FROM, EMAIL_SMTP, EMAIL_USER, EMAIL_PW, PORT_IN) VALUES (?, '127.0.0.1', ?, ?, 10143)", MailUser, MailUser, Password)
		Return Sql("SELECT MAX(GUID) FROM TBDD_EMAIL_ACCOUNT")
	End Function

	Public Function AddProfile(Name As String, AccountId As Integer, Optional Sequence As Integer = 0, Optional Active As Integer = 1) As Integer
		Sql("INSERT INTO TBEMLP_POLL_PROFILES (PROFILE_NAME, EMAIL_CONF_ID, SEQUENCE, ACTIVE) VALUES (?, ?, ?, ?)", Name, AccountId, Sequence, Active)
		Return Sql("SELECT MAX(GUID) FROM TBEMLP_POLL_PROFILES")
	End Function

	Public Function AddProcess(ProfileId As Integer, ProcessName As String, Optional DeleteMail As Integer = 0) As Integer
		Sql("INSERT INTO TBEMLP_POLL_PROCESS (PROFILE_ID, PROCESS_NAME, DELETE_MAIL, PATH_ORIGINAL, PATH_EMAIL_TEMP, PATH_EMAIL_ERRORS, WM_VECTOR_LOG, WM_OBJEKTTYPE, WM_IDX_BODY_TEXT, WM_IDX_BODY_SUBSTR_LENGTH) " &
			"VALUES (?, ?, ?, ?, ?, ?, 'Protokoll', 'Rechnung', 'Bemerkung', 40)", ProfileId, ProcessName, DeleteMail, Path.Combine(Root, "original"), Path.Combine(Root, "temp"), Root)
		Return Sql("SELECT MAX(GUID) FROM TBEMLP_POLL_PROCESS")
	End Function

	''' <summary>One active profile with one account and one process; returns the profile's GUID.</summary>
	Public Function AddSniffer(Optional ProcessName As String = "Attachment Sniffer", Optional Password As String = MailPassword) As Integer
		Dim oProfile = AddProfile("Sniffer", AddAccount(Password))
		AddProcess(oProfile, ProcessName)
		Return oProfile
	End Function

	Public Function NewMail(Subject As String, Body As String, ParamArray Attachments As String()) As MimeKit.MimeMessage
		Dim oBuilder As New MimeKit.BodyBuilder With {.TextBody = Body}
		For Each oName In Attachments
			oBuilder.Attachments.Add(oName, Text.Encoding.UTF8.GetBytes("Inhalt von " & oName))
		Next
		Dim oMessage As New MimeKit.MimeMessage With {.Subject = Subject, .Body = oBuilder.ToMessageBody(), .MessageId = Guid.NewGuid().ToString("N") & "@test.local"}
		oMessage.From.Add(New MimeKit.MailboxAddress("Absender", "absender@test.local"))
		oMessage.To.Add(New MimeKit.MailboxAddress("", MailUser))
		Return oMessage
	End Function

	''' <summary>Puts a mail into the inbox; returns its Message-ID.</summary>
	Public Function SendMail(Subject As String, Body As String, ParamArray Attachments As String()) As String
		Dim oMessage = NewMail(Subject, Body, Attachments)
		Using oClient = Imap()
			oClient.Inbox.Append(oMessage)
		End Using
		Return oMessage.MessageId
	End Function

	Public Function InboxIds() As List(Of String)
		Using oClient = Imap()
			oClient.Inbox.Open(FolderAccess.ReadOnly)
			Return oClient.Inbox.Fetch(0, -1, MessageSummaryItems.Envelope).Select(Function(m) m.Envelope.MessageId).ToList()
		End Using
	End Function

	Private Function Imap() As Net.Imap.ImapClient
		Dim oClient As New Net.Imap.ImapClient()
		oClient.Connect("127.0.0.1", 10143, Security.SecureSocketOptions.None)
		oClient.Authenticate(MailUser, MailPassword)
		Return oClient
	End Function

	Public Function StoreValue(DocumentPath As String, Index As String) As XElement
		Return XElement.Load(StoreFile).Elements("document").First(Function(d) CStr(d.Attribute("path")) = DocumentPath).Elements("value").FirstOrDefault(Function(v) CStr(v.Attribute("index")) = Index)
	End Function
End Module
