''' <summary>
''' Runs the service's SQL over ODBC (the connection string names the driver). Errors are logged and
''' answered with Nothing or False.
''' </summary>
Public Class clsDatabase
	Private Shared Logger As Modules.Logging.Logger
	Private ConnectionString As String

	Public Sub New(LogConf As Modules.Logging.LogConfig, ConStr As String)
		Logger = LogConf.GetLogger()
		ConnectionString = ConStr
	End Sub

	''' <summary>Opens the connection once to prove it.</summary>
	Public Function Init(ConStr As String) As Boolean
		Try
			Using oConnection As New Odbc.OdbcConnection(ConStr)
				oConnection.Open()
			End Using
			ConnectionString = ConStr
			Return True
		Catch ex As Exception
			Logger.Warn("Datenbankverbindung konnte nicht hergestellt werden: {0}", ex.Message)
			Return False
		End Try
	End Function

	Public Function Return_Datatable(SqlCommand As String) As DataTable
		Return Return_DatatableCS(SqlCommand, ConnectionString)
	End Function

	Public Function Return_DatatableCS(SqlCommand As String, ConStr As String) As DataTable
		Try
			Dim oTable As New DataTable
			Using oAdapter As New Odbc.OdbcDataAdapter(SqlCommand, ConStr)
				oAdapter.Fill(oTable)
			End Using
			Return oTable
		Catch ex As Exception
			Logger.Warn("Fehler bei SQL [{0}]", SqlCommand)
			Logger.Error(ex)
			Return Nothing
		End Try
	End Function

	''' <summary>The second parameter is kept for the callers' form; it is not evaluated.</summary>
	Public Function Execute_non_Query(SqlCommand As String, Unused As Boolean) As Boolean
		Logger.Debug("Execute_non_Query: {0}", SqlCommand)
		Return Execute(SqlCommand, Nothing)
	End Function

	Public Function Execute_Scalar(SqlCommand As String) As Object
		Dim oResult As Object = Nothing
		Execute(SqlCommand, oResult)
		Return oResult
	End Function

	''' <summary>Runs the statement; Result is the first column of its first row.</summary>
	Private Function Execute(SqlCommand As String, ByRef Result As Object) As Boolean
		Try
			Using oConnection As New Odbc.OdbcConnection(ConnectionString)
				oConnection.Open()
				Using oCommand As New Odbc.OdbcCommand(SqlCommand, oConnection)
					Result = oCommand.ExecuteScalar()
				End Using
			End Using
			Return True
		Catch ex As Exception
			Logger.Warn("Fehler bei SQL [{0}]", SqlCommand)
			Logger.Error(ex)
			Return False
		End Try
	End Function
End Class
