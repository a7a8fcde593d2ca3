' Replacement for the maker's SelviRex.Modules.Logging (LogConfig, Logger): plain lines with time
' and level, written to a log file in the folder the start names.
Namespace SelviRex.Modules.Logging

	Public Class LogConfig
		Private ReadOnly _LogFile As String
		Private ReadOnly _Lock As New Object

		''' <summary>Debug lines are written only while this is True.</summary>
		Public Property Debug As Boolean

		Public Sub New(LogPath As String, Optional Debug As Boolean = False)
			IO.Directory.CreateDirectory(LogPath)
			_LogFile = IO.Path.Combine(LogPath, "EMLProfiler_" & Now.ToString("yyyy-MM-dd") & ".log")
			Me.Debug = Debug
		End Sub

		Public Function GetLogger() As Logger
			Return New Logger(Me)
		End Function

		Friend Sub Write(Level As String, Message As String)
			SyncLock _Lock
				IO.File.AppendAllText(_LogFile, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}{3}", Now, Level, Message, Environment.NewLine))
			End SyncLock
		End Sub
	End Class

	Public Class Logger
		Private ReadOnly _Config As LogConfig

		Friend Sub New(Config As LogConfig)
			_Config = Config
		End Sub

		Public Sub Debug(Message As String, ParamArray Args As Object())
			If _Config.Debug Then _Config.Write("DEBUG", Format(Message, Args))
		End Sub

		Public Sub Info(Message As String, ParamArray Args As Object())
			_Config.Write("INFO", Format(Message, Args))
		End Sub

		Public Sub Warn(Message As String, ParamArray Args As Object())
			_Config.Write("WARN", Format(Message, Args))
		End Sub

		Public Sub [Error](ex As Exception)
			_Config.Write("ERROR", ex.ToString())
		End Sub

		' A message that does not format is written as it is.
		Private Shared Function Format(Message As String, Args As Object()) As String
			If Args Is Nothing OrElse Args.Length = 0 Then Return Message
			Try
				Return String.Format(Message, Args)
			Catch ex As FormatException
				Return Message
			End Try
		End Function
	End Class

End Namespace
