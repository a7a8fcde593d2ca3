' Replacement for Limilabs Mail.dll (not served here), on MimeKit: only the members the service calls.
Namespace Limilabs.Mail

	Public Interface IMail
		ReadOnly Property From As IList(Of Headers.MailBox)
		ReadOnly Property Subject As String
		ReadOnly Property MessageID As String
		ReadOnly Property [Date] As Date?
		ReadOnly Property Text As String
		ReadOnly Property Attachments As IList(Of MIME.MimeData)
		Sub Save(FilePath As String)
	End Interface

	''' <summary>An IMail over a parsed MimeKit message.</summary>
	Public Class MimeMail
		Implements IMail

		Private ReadOnly _Message As MimeKit.MimeMessage

		Public Sub New(Message As MimeKit.MimeMessage)
			_Message = Message
		End Sub

		Public ReadOnly Property From As IList(Of Headers.MailBox) Implements IMail.From
			Get
				Return _Message.From.Mailboxes.Select(Function(m) New Headers.MailBox(m.Address)).ToList()
			End Get
		End Property

		Public ReadOnly Property Subject As String Implements IMail.Subject
			Get
				Return If(_Message.Subject, "")
			End Get
		End Property

		Public ReadOnly Property MessageID As String Implements IMail.MessageID
			Get
				Return _Message.MessageId
			End Get
		End Property

		Public ReadOnly Property [Date] As Date? Implements IMail.Date
			Get
				If _Message.Date = DateTimeOffset.MinValue Then Return Nothing
				Return _Message.Date.LocalDateTime
			End Get
		End Property

		''' <summary>The plain text body (else the HTML body), its lines ending in CR LF as in the mail itself.</summary>
		Public ReadOnly Property Text As String Implements IMail.Text
			Get
				Dim oText As String = If(_Message.TextBody, _Message.HtmlBody)
				Return oText?.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
			End Get
		End Property

		Public ReadOnly Property Attachments As IList(Of MIME.MimeData) Implements IMail.Attachments
			Get
				Return _Message.Attachments.OfType(Of MimeKit.MimePart)().Select(Function(p) New MIME.MimeData(p)).ToList()
			End Get
		End Property

		Public Sub Save(FilePath As String) Implements IMail.Save
			_Message.WriteTo(FilePath)
		End Sub
	End Class

	Public Class MailBuilder
		Public Function CreateFromEmlFile(FilePath As String) As IMail
			Return New MimeMail(MimeKit.MimeMessage.Load(FilePath))
		End Function
	End Class

End Namespace

Namespace Limilabs.Mail.Headers

	Public Class MailBox
		Public ReadOnly Property Address As String

		Public Sub New(Address As String)
			Me.Address = Address
		End Sub
	End Class

End Namespace

Namespace Limilabs.Mail.MIME

	''' <summary>One attachment of a mail.</summary>
	Public Class MimeData
		Private ReadOnly _Part As MimeKit.MimePart

		Public Sub New(Part As MimeKit.MimePart)
			_Part = Part
		End Sub

		''' <summary>The attachment's file name without folders and characters a file name can't hold.</summary>
		Public ReadOnly Property SafeFileName As String
			Get
				Dim oName As String = IO.Path.GetFileName(If(_Part.FileName, "").Replace("\", "/"))
				Return String.Join("", oName.Split(IO.Path.GetInvalidFileNameChars()))
			End Get
		End Property

		Public Sub Save(FilePath As String)
			Using oStream As IO.FileStream = IO.File.Create(FilePath)
				_Part.Content.DecodeTo(oStream)
			End Using
		End Sub
	End Class

End Namespace
