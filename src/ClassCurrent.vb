''' <summary>
''' State of the current profile, mail and windream document, shared by clsWorker, clsWorkEmail and
''' the windream classes.
''' </summary>
Public Class ClassCurrent
	Public Shared CURRENT_DEBUG_LOCAL_EMAIL As String = ""
	Public Shared CURRENT_PROFILE_GUID As Integer
	Public Shared CURRENT_POLL_TYPE As String
	Public Shared CURRENT_EMAIL_GUID As Integer
	Public Shared DT_POLL_PROCESS As DataTable
	Public Shared DT_STEPS As DataTable
	Public Shared DT_INDEXING_STEPS As DataTable
	Public Shared TEMP_FILES As New List(Of String)
	Public Shared TEMP_HTML_RESULTS As New List(Of String)
	Public Shared CURRENT_WORKMAIL_LIST As New List(Of Limilabs.Mail.IMail)

	Public Shared MAIL_FROM As String
	Public Shared MAIL_SERVER As String
	Public Shared MAIL_PORT As Integer
	Public Shared MAIL_USER As String
	Public Shared MAIL_USER_PW As String
	Public Shared MAIL_INBOX_NAME As String
	Public Shared MAIL_ARCHIVE_FOLDER As String

	Public Shared CURRENT_MAIL_MESSAGE As Limilabs.Mail.IMail
	Public Shared CURRENT_MAIL_MESSAGE_ID As String
	Public Shared CURRENT_MAIL_SUBJECT As String
	Public Shared CURRENT_MAIL_FROM As String
	Public Shared CURRENT_MAIL_BODY_ALL As String
	Public Shared CURRENT_MAIL_BODY_ANSWER1 As String
	Public Shared CURRENT_MAIL_BODY_Substr2 As String
	Public Shared CURRENT_MAIL_PROCESS_NAME As String
	Public Shared CURRENT_TEMP_MAIL_PATH As String
	Public Shared MessageError As Boolean
	Public Shared PATH_TEMP As String
	Public Shared PATH_ERROR As String

	Public Shared POLL_STEP_GUID As Integer
	Public Shared POLL_STEP_PROCESS_ID As Integer
	Public Shared POLL_KEYWORDS As String
	Public Shared KEYWORDS_SPLIT As String()

	Public Shared WM_DRIVE As String
	Public Shared WM_CON_STRING As String
	Public Shared WM_REFERENCE_INDEX As String
	Public Shared WM_VECTOR_LOG As String
	Public Shared WM_OBJEKTTYPE As String
	Public Shared WM_IDX_BODY_TEXT As String
	Public Shared WM_IDX_BODY_SUBSTR_LENGTH As Integer
	Public Shared CURRENT_DOC_ID As Integer
	Public Shared CURRENT_DOC_PATH As String
	Public Shared CURRENT_WM_DOC As WINDREAMLib.WMObject
End Class
