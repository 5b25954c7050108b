Imports System.Data.SqlClient

''' <summary>
''' The backup date in K_管理情報 ([前回標準バックアップ日時], as BrameTra's PropDB reads it).
''' </summary>
Friend Class KKanriDao
	Private ReadOnly connectionString_ As String

	Public Sub New(connectionString As String)
		connectionString_ = connectionString
	End Sub

	Public Function GetBackupDateTime(databaseName As String) As DateTime
		Using connection = DaoFactory.Open(connectionString_, databaseName),
			command As New SqlCommand("SELECT [前回標準バックアップ日時] FROM [K_管理情報] WHERE [更新キー] Is Not Null", connection)
			Dim value = command.ExecuteScalar()
			Return If(value Is Nothing OrElse IsDBNull(value), DateTime.MinValue, CDate(value))
		End Using
	End Function

	''' <summary>
	''' Sets the backup date to now (to the second) and returns it.
	''' </summary>
	Public Function UpdateBackupDateTime(databaseName As String) As DateTime
		Dim now = DateTime.Now
		now = now.AddTicks(-(now.Ticks Mod TimeSpan.TicksPerSecond))
		Using connection = DaoFactory.Open(connectionString_, databaseName),
			command As New SqlCommand("UPDATE [K_管理情報] SET [前回標準バックアップ日時] = @now WHERE [更新キー] Is Not Null", connection)
			command.Parameters.Add("@now", SqlDbType.DateTime).Value = now
			command.ExecuteNonQuery()
		End Using
		Return now
	End Function
End Class
