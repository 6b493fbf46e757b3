Imports Mono.Data.Sqlite

Namespace Global.iData

	Public Class iProvider
		Public Enum runTimeType
			modDeliver
		End Enum
	End Class

	Public NotInheritable Class Types
		''' <summary>Text of a value, "" for Nothing or DBNull.</summary>
		Public Shared Function [CStr](value As Object) As String
			If value Is Nothing OrElse IsDBNull(value) Then Return ""
			Return value.ToString()
		End Function
	End Class

	''' <summary>The SQLite database; one connection per call, as events are written from pool threads.</summary>
	Public Class db
		Private ReadOnly ConnectionString As String

		Public Sub New(connectionString As String)
			Me.ConnectionString = connectionString
		End Sub

		''' <summary>Runs the statement with its values bound to @p0, @p1, ... in order.</summary>
		Public Function GetRows(sql As String, ParamArray values() As Object) As DataTable
			Using con As New SqliteConnection(ConnectionString), cmd As SqliteCommand = con.CreateCommand()
				con.Open()
				cmd.CommandText = sql
				For i As Integer = 0 To values.Length - 1
					cmd.Parameters.AddWithValue("@p" & i, values(i))
				Next
				Dim table As New DataTable
				Using reader As SqliteDataReader = cmd.ExecuteReader()
					table.Load(reader)
				End Using
				Return table
			End Using
		End Function

		Public Shared Function GetSingleRow(table As DataTable) As DataRow
			If table Is Nothing OrElse table.Rows.Count = 0 Then Return Nothing
			Return table.Rows(0)
		End Function

		Public Shared Sub ClearDS(row As DataRow)
			If row IsNot Nothing Then row.Table.Dispose()
		End Sub
	End Class

End Namespace
