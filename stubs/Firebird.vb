' Replacement for the maker's SelviRex.Modules.Database.Firebird, on FirebirdSql.Data.FirebirdClient.
Namespace SelviRex.Modules.Database

	Public Class Firebird
		Private ReadOnly _Logger As Logging.Logger
		Private ReadOnly _ConnectionString As String

		Public Sub New(LogConfig As Logging.LogConfig, Datasource As String, Database As String, User As String, Password As String)
			_Logger = LogConfig.GetLogger()
			Dim oBuilder As New FirebirdSql.Data.FirebirdClient.FbConnectionStringBuilder With {
				.DataSource = Datasource, .Database = Database, .UserID = User, .Password = Password, .Charset = "UTF8"}
			_ConnectionString = oBuilder.ConnectionString
		End Sub

		Public Function ExecuteNonQuery(SqlCommand As String) As Boolean
			Try
				Using oConnection As New FirebirdSql.Data.FirebirdClient.FbConnection(_ConnectionString)
					oConnection.Open()
					Using oCommand As New FirebirdSql.Data.FirebirdClient.FbCommand(SqlCommand, oConnection)
						oCommand.ExecuteNonQuery()
					End Using
				End Using
				Return True
			Catch ex As Exception
				_Logger.Error(ex)
				Return False
			End Try
		End Function
	End Class

End Namespace
