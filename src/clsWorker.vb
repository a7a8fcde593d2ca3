' Polls the mail profiles configured in the database and hands each fetched message to
' clsWorkEmail. The constructor builds the helper objects, and Start_WorkingProfiles drives a run.
' A run initializes the database and, if enabled, windream. It then loads the profiles and, for
' each one, loads its processes and steps, resolves its account credentials, fills
' CURRENT_WORKMAIL_LIST from IMAP or a local .eml file and processes every message. It finally
' stamps LAST_TICK and deletes the files gathered in TEMP_FILES. Data moves through module-level
' globals (CURRENT_*, MAIL_*, DT_*), so each profile resets and refills them before any message is
' handled.
Imports SelviRex.EMLProfiler.ClassCurrent
Imports SelviRex.Modules.Logging
Imports WINDREAMLib

Public Class clsWorker
	Private Shared Logger As Logger
	Private MyLogger As LogConfig
	Private _emailIMAP As clsEmailIMAP
	Private _Database As clsDatabase
	''' <summary>
	''' When False, _windream and _windream_index are never created, so every use of them is guarded
	''' by this same flag.
	''' </summary>
	Private _USE_WM As Boolean = False
	Private _windream As clsWindream_allgemein
	Private _windream_index As clsWindream_Index
	Private _workmail As clsWorkEmail
	Private _wrapper As clsEncryption
	''' <summary>
	''' Zero means all active profiles in SEQUENCE order; any other value selects only the profile
	''' with that GUID, without an ACTIVE filter.
	''' </summary>
	Private _POLL_PROFILEID As Integer = 0
	Private _limilab As Modules.Messaging.Limilab
	Private cs As String

	Public Sub New(LogConf As LogConfig, ConStr As String, POLL_PROFILEID As Integer, FB_DATASOURCE As String, FB_DATABASE As String, FB_USER As String, FB_PW As String, USE_WM As Boolean, EmailAccountID As Integer, Optional plocaleml As String = "")
		Logger = LogConf.GetLogger
		_limilab = New Modules.Messaging.Limilab(LogConf)
		_emailIMAP = New clsEmailIMAP(LogConf, ConStr)
		_Database = New clsDatabase(LogConf, ConStr)
		cs = ConStr
		_USE_WM = USE_WM
		If _USE_WM = True Then
			_windream = New clsWindream_allgemein(LogConf)
			_windream_index = New clsWindream_Index(LogConf)
		End If
		_workmail = New clsWorkEmail(LogConf, ConStr, FB_DATASOURCE, FB_DATABASE, FB_USER, FB_PW, USE_WM, EmailAccountID)
		_wrapper = New clsEncryption("ENCRYPTION_KEY_PLACEHOLDER", LogConf)
		_POLL_PROFILEID = POLL_PROFILEID
		' Read later only when Start_WorkingProfiles runs with LocalEmail True.
		CURRENT_DEBUG_LOCAL_EMAIL = plocaleml
	End Sub

	''' <summary>
	''' Runs the whole pipeline in local mode, so each profile with a valid account processes the
	''' .eml file instead of polling a server; exceptions are discarded here.
	''' </summary>
	Public Sub Debug_Local_Email()
		Try
			Start_WorkingProfiles(True)
		Catch ex As Exception

		End Try

	End Sub

	Public Sub Start_WorkingProfiles(Optional LocalEmail As Boolean = False)
		Try
			' CLEAR TEMPFILE LIST ONCE
			TEMP_FILES.Clear()
			' If database Init fails nothing runs, and not even the config LAST_TICK is updated.
			If (_Database.Init(cs) = True) Then
				Logger.Debug(String.Format("now windream_init... "))
				If _USE_WM = True Then
					If (_windream.Init() = False) Then
						Logger.Info(String.Format("windream could not be initialized!!"))
						' A windream failure ends the run before any profile is polled.
						Exit Sub
					End If
					Logger.Debug(String.Format("windream_initialized!"))
				End If
				Dim query_stmnt As String = "SELECT * FROM TBEMLP_POLL_PROFILES"
				If _POLL_PROFILEID = 0 Then
					query_stmnt = query_stmnt + " WHERE ACTIVE = 1 order by SEQUENCE"
				Else
					' Example: _POLL_PROFILEID 7 gives "SELECT * FROM TBEMLP_POLL_PROFILES WHERE
					' GUID = 7".
					query_stmnt = query_stmnt + " WHERE GUID = " & _POLL_PROFILEID
				End If

				' Accounts are loaded once per run and filtered in memory for each profile below.
				Dim dtEmailacc As DataTable = _Database.Return_Datatable("SELECT * FROM TBDD_EMAIL_ACCOUNT WHERE ACTIVE = 1")

				Dim dtPollProfiles = _Database.Return_Datatable(query_stmnt)
				If Not IsNothing(dtPollProfiles) Then
					If dtPollProfiles.Rows.Count > 0 Then
						'1. Poll specified Profile or get all active profiles sorted by 'sequence' field
						Logger.Debug("count of active profiles: " & dtPollProfiles.Rows.Count.ToString)
						'For each profile
						For Each POLL_PROFILE As DataRow In dtPollProfiles.Rows
							CURRENT_PROFILE_GUID = POLL_PROFILE.Item("GUID")
							'2. Get the Poll-Profile-conf from TBEMLP_POLL_PROCESS
							DT_POLL_PROCESS = Nothing
							Dim qDTPOLLPROCESS As String = String.Format("SELECT * FROM TBEMLP_POLL_PROCESS WHERE PROFILE_ID = {0} AND ACTIVE = 1", CURRENT_PROFILE_GUID)

							DT_POLL_PROCESS = _Database.Return_Datatable(qDTPOLLPROCESS)
							'If not nothing - pull the configured email-profiles and work them
							If Not IsNothing(DT_POLL_PROCESS) Then
								If DT_POLL_PROCESS.Rows.Count = 0 Then
									Logger.Info("No processes configured for this Email-Profile - " & qDTPOLLPROCESS)
									' A profile without active processes is skipped without
									' updating its LAST_TICK.
									GoTo NextProfile
								End If
								DT_STEPS = Nothing
								' Steps of all active processes of this profile, joined through
								' PROCESS_ID.
								DT_STEPS = _Database.Return_Datatable(String.Format("SELECT T.* FROM TBEMLP_POLL_STEPS T,TBEMLP_POLL_PROCESS T1  WHERE T.PROCESS_ID = T1.GUID AND T1.PROFILE_ID = {0} AND T1.ACTIVE = 1", CURRENT_PROFILE_GUID))
							Else
								Logger.Warn("DT_POLL_PROCESS is nothing")
								GoTo NextProfile
							End If

							' Reset before resolving the account so that values from the previous
							' profile do not carry over; MAIL_PORT and MAIL_ARCHIVE_FOLDER are
							' simply overwritten when an account matches.
							CURRENT_EMAIL_GUID = Nothing
							MAIL_FROM = ""
							MAIL_SERVER = ""
							MAIL_USER = ""
							MAIL_USER_PW = ""
							CURRENT_POLL_TYPE = POLL_PROFILE.Item("POLL_TYPE")
							Logger.Debug(String.Format("Working on profile: ({0}-{1}-{2}) ", POLL_PROFILE.Item("GUID"), POLL_PROFILE.Item("PROFILE_NAME"), CURRENT_POLL_TYPE))
							CURRENT_EMAIL_GUID = POLL_PROFILE.Item("EMAIL_CONF_ID")

							' Example: EMAIL_CONF_ID 3 gives the DataTable.Select filter "GUID =
							' 3".
							Dim expression As String = "GUID = " & CStr(CURRENT_EMAIL_GUID)
							Logger.Debug("Expression Filter email: " & expression)
							Logger.Debug("DT_TBDD_EMAIL.rowCount: " & CStr(dtEmailacc.Rows.Count))
							Dim ResultFilter() As DataRow = dtEmailacc.Select(expression)
							' Exactly one matching active account is required; zero or duplicate
							' matches fall to the warning at the end, with no LAST_TICK update.
							If ResultFilter.Length = 1 Then
								For Each row As DataRow In ResultFilter
									MAIL_FROM = row("EMAIL_FROM")
									MAIL_SERVER = row("EMAIL_SMTP")
									MAIL_USER = row("EMAIL_USER")
									MAIL_USER_PW = row("EMAIL_PW")
									MAIL_PORT = row("PORT_IN")
									MAIL_INBOX_NAME = "Inbox"
									MAIL_ARCHIVE_FOLDER = row("ARCHIVE_FOLDER")
									Logger.Debug(String.Format("{0}-{1}", MAIL_FROM, MAIL_SERVER))
									Dim PWPlain As String = _wrapper.DecryptData(MAIL_USER_PW)
									' If decryption returns Nothing or an empty string,
									' MAIL_USER_PW keeps the stored value from the row.
									If (IsNothing(PWPlain) = False) Then
										If (PWPlain <> String.Empty) Then
											MAIL_USER_PW = PWPlain
										Else
											Logger.Warn(String.Format("PWPlain is string.empty - Could not decrypt passwort"))
										End If
									Else
										Logger.Warn(String.Format("PWPlain is nothing - Could not decrypt passwort"))
									End If
								Next
								' Cleared so that messages from the previous profile are not
								' processed again.
								CURRENT_WORKMAIL_LIST.Clear()

								' An empty EMAIL_SMTP skips fetching, but the profile's LAST_TICK
								' is still updated.
								If (MAIL_SERVER <> "") Then
									Dim isemailfetchedover As Boolean = False

									'IMAP Use imap 
									If LocalEmail = True Then
										isemailfetchedover = True
										' Local mode ignores POLL_TYPE and loads the file at
										' CURRENT_DEBUG_LOCAL_EMAIL for every profile.
										Dim oLocalMail As Limilabs.Mail.IMail = New Limilabs.Mail.MailBuilder().CreateFromEmlFile(CURRENT_DEBUG_LOCAL_EMAIL)
										CURRENT_WORKMAIL_LIST.Add(oLocalMail)
									Else
										' Only "IMAP" fills the list here; any other poll type
										' leaves it empty, so the profile logs "No emails".
										Select Case CURRENT_POLL_TYPE
											Case "IMAP"
												isemailfetchedover = _emailIMAP.FetchIMAPMessagesS22(MAIL_SERVER, MAIL_PORT, MAIL_USER, MAIL_USER_PW, MAIL_INBOX_NAME, False, False, "")
											Case "POP"

										End Select
									End If

									'Fetch List Emails
									If (CURRENT_WORKMAIL_LIST.Count > 0) Then
										Logger.Info(String.Format("Worked/Pulled: [{0}] E-Mails", CURRENT_WORKMAIL_LIST.Count))
										'LOOP-THROUGH-MESSAGES
										Try
											' An exception on one message stops the remaining
											' messages of this profile; the catch lets the run
											' continue to LAST_TICK and the next profile.
											For Each EMailMessage As Limilabs.Mail.IMail In CURRENT_WORKMAIL_LIST
												'STARTING FETCHING for each eMail
												_workmail.WorkEmailMessage(EMailMessage)
												CURRENT_MAIL_MESSAGE = Nothing
											Next
										Catch ex As Exception
											Logger.Warn(String.Format("Error converting CURRENT_WORKMAIL_LIST to IsoftMesage: {0} ", ex.Message))
										End Try

									Else
										Logger.Debug(String.Format("No emails for profile!"))
									End If
								Else
									Logger.Warn("For the Email-Profile ID " & CStr(CURRENT_EMAIL_GUID) & " no record could be found!")
								End If
								'Update Profile last Tick
								_Database.Execute_non_Query("UPDATE TBEMLP_POLL_PROFILES SET LAST_TICK = GETDATE() WHERE GUID = " & POLL_PROFILE.Item("GUID").ToString, False)

							Else
								Logger.Warn("For the Email-Profile ID " & CStr(CURRENT_EMAIL_GUID) & " no record could be found! Check wether Email-Profile is active!")
							End If
' Jump target for profiles skipped because of a missing or empty process table.
NextProfile:
						Next
						' Temp files are removed only after all profiles have run, and only when
						' at least one profile row was found; a failed delete is logged and the
						' loop continues.
						Try
							For Each oTempFile As String In TEMP_FILES
								If IO.File.Exists(oTempFile) = True Then
									Try
										IO.File.Delete(oTempFile)
									Catch ex As Exception
										Logger.Warn(String.Format("TempFileDelete - Could not delete the tempfile from TEMP_FILES: {0}", ex.Message))
									End Try
								End If
							Next
						Catch ex As Exception
							Logger.Warn(String.Format("TempFileDelete(X) - Could not delete the tempfile from TEMP_FILES: {0}", ex.Message))
						End Try
					Else
						Logger.Info("No active profiles")
					End If
				End If
				' Runs whenever database Init succeeded, even when the profile query returned
				' Nothing or no rows.
				_Database.Execute_non_Query("UPDATE TBEMLP_CONFIG SET LAST_TICK = GETDATE() WHERE GUID = 1", False)
			End If

		Catch ex As Exception
			' Any other failure ends the whole run here, including later profiles.
			Logger.Error(ex)
		End Try
	End Sub

#Region "Declarations"

#End Region


End Class
