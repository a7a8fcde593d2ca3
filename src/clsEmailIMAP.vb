''' <summary>
''' Fetches a mailbox's new mails over IMAP (MailKit) into ClassCurrent.CURRENT_WORKMAIL_LIST.
''' </summary>
Public Class clsEmailIMAP
	Private Shared Logger As Modules.Logging.Logger

	Public Sub New(LogConf As Modules.Logging.LogConfig, ConStr As String)
		Logger = LogConf.GetLogger()
	End Sub

	''' <summary>
	''' Adds the folder's unseen mails to CURRENT_WORKMAIL_LIST and marks them seen, so the next pass
	''' does not fetch them again. True when the folder was read. The last three parameters are kept
	''' for the worker's call; they are not evaluated.
	''' </summary>
	Public Function FetchIMAPMessagesS22(MailServer As String, MailPort As Integer, MailUser As String, MailPassword As String, MailFolder As String, Unused1 As Boolean, Unused2 As Boolean, Unused3 As String) As Boolean
		Try
			Using oClient As New MailKit.Net.Imap.ImapClient()
				oClient.Connect(MailServer, MailPort, MailKit.Security.SecureSocketOptions.Auto)
				oClient.Authenticate(MailUser, MailPassword)
				Dim oFolder = oClient.GetFolder(MailFolder)
				oFolder.Open(MailKit.FolderAccess.ReadWrite)
				Dim oUids = oFolder.Search(MailKit.Search.SearchQuery.NotSeen)
				Logger.Debug("IMAP: {0} neue E-Mails in [{1}]", oUids.Count, MailFolder)
				For Each oUid In oUids
					ClassCurrent.CURRENT_WORKMAIL_LIST.Add(New Limilabs.Mail.MimeMail(oFolder.GetMessage(oUid)))
				Next
				oFolder.AddFlags(oUids, MailKit.MessageFlags.Seen, True)
				oClient.Disconnect(True)
			End Using
			Return True
		Catch ex As Exception
			Logger.Warn("IMAP-Abruf von [{0}@{1}:{2}] fehlgeschlagen: {3}", MailUser, MailServer, MailPort, ex.Message)
			Return False
		End Try
	End Function
End Class
