''' <summary>
''' The service's settings (My.Settings), read from the program's .config file; the values below are
''' the defaults (see Settings.settings).
''' </summary>
Namespace My

	Partial Friend NotInheritable Class MySettings
		Inherits Global.System.Configuration.ApplicationSettingsBase

		Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

		Public Shared ReadOnly Property [Default]() As MySettings
			Get
				Return defaultInstance
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Driver={MariaDB Unicode};Server=127.0.0.1;Port=13306;Database=dbo;Uid=emlp;Pwd=emlp;Option=2;")>
		Public ReadOnly Property ConStr() As String
			Get
				Return CType(Me("ConStr"), String)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
		Public ReadOnly Property POLL_PROFILEID() As Integer
			Get
				Return CType(Me("POLL_PROFILEID"), Integer)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>
		Public ReadOnly Property FB_DATASOURCE() As String
			Get
				Return CType(Me("FB_DATASOURCE"), String)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("/var/lib/firebird/3.0/data/emlp.fdb")>
		Public ReadOnly Property FB_DATABASE() As String
			Get
				Return CType(Me("FB_DATABASE"), String)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("EMLP")>
		Public ReadOnly Property FB_USER() As String
			Get
				Return CType(Me("FB_USER"), String)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("emlp")>
		Public ReadOnly Property FB_PW() As String
			Get
				Return CType(Me("FB_PW"), String)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
		Public ReadOnly Property USE_WM() As Boolean
			Get
				Return CType(Me("USE_WM"), Boolean)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1")>
		Public ReadOnly Property EmailAccountID() As Integer
			Get
				Return CType(Me("EmailAccountID"), Integer)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("W")>
		Public ReadOnly Property WM_DRIVE() As String
			Get
				Return CType(Me("WM_DRIVE"), String)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Driver={MariaDB Unicode};Server=127.0.0.1;Port=13306;Database=dbo;Uid=emlp;Pwd=emlp;Option=2;")>
		Public ReadOnly Property WM_CON_STRING() As String
			Get
				Return CType(Me("WM_CON_STRING"), String)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Log")>
		Public ReadOnly Property LOG_PATH() As String
			Get
				Return CType(Me("LOG_PATH"), String)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
		Public ReadOnly Property LOG_DEBUG() As Boolean
			Get
				Return CType(Me("LOG_DEBUG"), Boolean)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("60")>
		Public ReadOnly Property PAUSE_SECONDS() As Integer
			Get
				Return CType(Me("PAUSE_SECONDS"), Integer)
			End Get
		End Property

		<Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("EMLProfiler")>
		Public ReadOnly Property PraefixSubject() As String
			Get
				Return CType(Me("PraefixSubject"), String)
			End Get
		End Property
	End Class

	Friend Module MySettingsProperty
		Friend ReadOnly Property Settings() As MySettings
			Get
				Return MySettings.Default
			End Get
		End Property
	End Module

End Namespace
