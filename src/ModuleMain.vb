''' <summary>
''' The start: runs a polling pass once per pause, for ever; with one argument, the path of an .eml
''' file, works that file once instead.
''' </summary>
Module ModuleMain
	Sub Main(Args As String())
		Dim oLogConfig As New Modules.Logging.LogConfig(My.Settings.LOG_PATH, My.Settings.LOG_DEBUG)
		ClassCurrent.WM_DRIVE = My.Settings.WM_DRIVE
		ClassCurrent.WM_CON_STRING = My.Settings.WM_CON_STRING
		Dim oWorker As New clsWorker(oLogConfig, My.Settings.ConStr, My.Settings.POLL_PROFILEID, My.Settings.FB_DATASOURCE, My.Settings.FB_DATABASE,
			My.Settings.FB_USER, My.Settings.FB_PW, My.Settings.USE_WM, My.Settings.EmailAccountID, If(Args.Length = 1, Args(0), ""))
		If Args.Length = 1 Then
			oWorker.Debug_Local_Email()
			Return
		End If
		Do
			oWorker.Start_WorkingProfiles()
			Threading.Thread.Sleep(My.Settings.PAUSE_SECONDS * 1000)
		Loop
	End Sub
End Module
