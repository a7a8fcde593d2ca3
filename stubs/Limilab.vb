' Replacement for the maker's SelviRex.Modules.Messaging.Limilab, on MailKit: deletes a mail from the
' mailbox it was handed.
Namespace SelviRex.Modules.Messaging

	Public Class Limilab
		Private ReadOnly _Logger As Logging.Logger
		Private _Server, _User, _Password, _Folder As String
		Private _Port As Integer

		Public Sub New(LogConfig As Logging.LogConfig)
			_Logger = LogConfig.GetLogger()
		End Sub

		''' <summary>The mailbox that DeleteMessageByUID works on.</summary>
		Public Sub InitIMAP(Server As String, Port As Integer, User As String, Password As String, Folder As String)
			_Server = Server : _Port = Port : _User = User : _Password = Password : _Folder = Folder
		End Sub

		''' <summary>Deletes the mails whose Message-ID is MessageId (without angle brackets).</summary>
		Public Function DeleteMessageByUID(MessageId As String) As Boolean
			Try
				Using oClient As New MailKit.Net.Imap.ImapClient()
					oClient.Connect(_Server, _Port, MailKit.Security.SecureSocketOptions.Auto)
					oClient.Authenticate(_User, _Password)
					Dim oFolder = oClient.GetFolder(_Folder)
					oFolder.Open(MailKit.FolderAccess.ReadWrite)
					Dim oUids = oFolder.Search(MailKit.Search.SearchQuery.HeaderContains("Message-ID", MessageId))
					oFolder.AddFlags(oUids, MailKit.MessageFlags.Deleted, True)
					oFolder.Expunge()
					oClient.Disconnect(True)
					_Logger.Info("Deleted {0} message(s) with Message-ID [{1}]", oUids.Count, MessageId)
					Return oUids.Count > 0
				End Using
			Catch ex As Exception
				_Logger.Error(ex)
				Return False
			End Try
		End Function
	End Class

End Namespace
