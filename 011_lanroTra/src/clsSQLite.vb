Imports System.Data.SQLite
Imports System.Windows.Forms

Public Class clsSQLite
Implements IDisposable
#Region "IDisposable 成員"
	''' <summary>
	''' Set after the first Dispose so that later calls do not release the connection a second time.
	''' </summary>
	Private disposedValue As Boolean = False        ' 偵測多餘的呼叫
	'IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
			End If
			db_Release()
		End If
		Me.disposedValue = True
	End Sub
	' Visual Basic 加入這個程式碼的目的是為了正確地實作可處置的模式。
	Public Sub Dispose() Implements IDisposable.Dispose
		' 請勿變更這個程式碼。請將前置清除程式碼放到上面 Dispose(ByVal disposing As Boolean) 中。
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

	''' <summary>
	''' Key is a table name and value is its full CREATE TABLE statement, used both to create the
	''' table and, in CheckFields, to find columns to add.
	''' </summary>
	Private _dicTables As Dictionary(Of String, String)
	Private _Conn As SQLiteConnection = Nothing
	Private _dbName As String = IO.Path.Combine(Application.StartupPath, "app.db")
	''' <summary>
	''' Monitor lock shared by the methods that use _Conn; it is re-entrant, so ChkTable can call
	''' GetFieldsInfo while already holding it.
	''' </summary>
	Private _syncObj As New Object

	Public Sub New(ByVal dicTables As Dictionary(Of String, String))
		_dicTables = dicTables
		' The schema map must be assigned before opening because db_Open reads it.
		db_Open()
	End Sub

	Private Sub xxxInitTableTxt()
	End Sub

	Private Function OptimizationConn() As Boolean
		'http://www.sqlite.org/pragma.html#pragma_synchronous
		Try
			If IsNothing(_Conn) = False Then
				Dim Cmd As SQLiteCommand = _Conn.CreateCommand
				' synchronous=OFF lets SQLite skip waiting for disk flushes, trading durability
				' after a crash for write speed.
				Cmd.CommandText = "PRAGMA synchronous=OFF"
				Cmd.ExecuteNonQuery()
				Cmd.CommandText = "PRAGMA temp_store=MEMORY"
				Cmd.ExecuteNonQuery()
				' incremental_vacuum only frees pages when the file uses incremental auto_vacuum;
				' otherwise it has no effect.
				Cmd.CommandText = "PRAGMA incremental_VACUUM"
				Cmd.ExecuteNonQuery()

				Cmd.CommandText = "PRAGMA encoding='UTF-8'"
				Cmd.ExecuteNonQuery()

				Cmd.Dispose()
				Return True
			End If
		Catch ex As Exception
		End Try
		Return False
	End Function

	''' <summary>
	''' Rebuilds the whole file to reclaim free space; with no connection or a failed VACUUM the
	''' function returns its default False.
	''' </summary>
	Public Function db_Compact() As Boolean
		If IsNothing(_Conn) = False Then
			SyncLock _syncObj
				Try
					Dim Cmd As SQLiteCommand = _Conn.CreateCommand
					Cmd.CommandText = "VACUUM"
					Cmd.ExecuteNonQuery()
					Cmd.Dispose()
					Return True
				Catch ex As Exception
				End Try
			End SyncLock
		End If
	End Function

	Private Function CreateTable(ByVal TableName As String) As Boolean
		Try
			' Names absent from the map return False; both callers already hold _syncObj.
			If _dicTables.ContainsKey(TableName) Then
				If IsNothing(_Conn) = False Then
					Dim Cmd As SQLiteCommand = _Conn.CreateCommand
					Cmd.CommandText = _dicTables(TableName)
					Cmd.ExecuteNonQuery()
					Cmd.Dispose()
					Return True
				End If
			End If
		Catch ex As Exception
		End Try
		Return False
	End Function

	Private Function CreateDB() As Boolean
		Try
			If IsNothing(_Conn) = False Then
				SyncLock _syncObj
					If IsNothing(_dicTables) = False AndAlso _dicTables.Count > 0 Then
						Dim nK As String
						For Each nK In _dicTables.Keys
							CreateTable(nK)
						Next
					End If
					Return True
				End SyncLock
			End If
		Catch ex As Exception
		End Try
		Return False
	End Function

	Private Function db_DropTable(ByVal TableName As String) As Boolean
		Try
			If IsNothing(_Conn) = False Then
				SyncLock _syncObj
					Dim Cmd As SQLiteCommand = _Conn.CreateCommand
					Cmd.CommandText = "DROP TABLE " & TableName
					Cmd.ExecuteNonQuery()
					Cmd.Dispose()
					Return True
				End SyncLock
			End If
		Catch ex As Exception
		End Try
		Return False
	End Function

	Public Class stFieldInfo
		Public Name As String = ""
		Public Type As String = ""
		Public NotNull As Boolean = False
		Public DefValue As Object = Nothing
		Public PK As Boolean = False
	End Class
	Private Function GetFieldsInfo(ByVal TableName As String) As List(Of stFieldInfo)
		Dim Lst As New List(Of stFieldInfo)
		If IsNothing(_Conn) = False Then
			SyncLock _syncObj
				Dim Cmd As SQLiteCommand = _Conn.CreateCommand
				' table_info yields one row per column; for an unknown table it yields no rows and
				' an empty list is returned.
				Cmd.CommandText = String.Format("PRAGMA table_info({0})", TableName)
				Dim Dr = Cmd.ExecuteReader
				If Dr.HasRows Then
					Dim Idx_Name As Integer = Dr.GetOrdinal("name")
					Dim Idx_Type As Integer = Dr.GetOrdinal("type")
					Dim Idx_NotNull As Integer = Dr.GetOrdinal("notnull")
					Dim Idx_Def As Integer = Dr.GetOrdinal("dflt_value")
					Dim Idx_PK As Integer = Dr.GetOrdinal("pk")
					Do While Dr.Read
						Dim AddInfo As New stFieldInfo
						With AddInfo
							If Dr.IsDBNull(Idx_Name) = False Then .Name = Dr.GetString(Idx_Name)
							If Dr.IsDBNull(Idx_Type) = False Then .Type = Dr.GetString(Idx_Type)
							' notnull and pk are integers in SQLite; GetBoolean turns any nonzero
							' value into True, so composite-key positions collapse to a flag.
							If Dr.IsDBNull(Idx_NotNull) = False Then .NotNull = Dr.GetBoolean(Idx_NotNull)
							If Dr.IsDBNull(Idx_Def) = False Then .DefValue = Dr.GetValue(Idx_Def)
							If Dr.IsDBNull(Idx_PK) = False Then .PK = Dr.GetBoolean(Idx_PK)
						End With
						Lst.Add(AddInfo)
					Loop
				End If
				Dr.Close()
				Cmd.Dispose()
			End SyncLock
		End If
		Return Lst
	End Function

	Private Sub CheckFields(ByVal TableName As String)
		If _dicTables.ContainsKey(TableName) = True Then
			Dim LstFieldInfo As List(Of stFieldInfo) = GetFieldsInfo(TableName)
			Dim strSql As String = _dicTables(TableName)

			' Example: "CREATE TABLE AlarmLog ([StartTime] DATETIME, [RecFile] TEXT);" splits into
			' "CREATE TABLE AlarmLog ([StartTime] DATETIME" and " [RecFile] TEXT);"; only the
			' second starts with "[" after trimming, giving ColName "RecFile" from the text
			' between the first brackets.
			Dim cols() As String = Split(strSql, ",")
			If cols.Length > 0 Then
				For i As Integer = 0 To cols.Length - 1
					If cols(i).Trim.Substring(0, 1) = "[" Then
						Dim idx_s As Integer = cols(i).IndexOf("[") + 1
						Dim idx_e As Integer = cols(i).IndexOf("]")
						Dim len As Integer = idx_e - idx_s
						Dim ColName As String = cols(i).Substring(idx_s, len)
						Dim IsChk As Boolean = True

						For Each stInfo As stFieldInfo In LstFieldInfo
							If stInfo.Name = ColName Then
								IsChk = False
								Exit For
							End If
						Next


						If IsChk = True Then
							Dim Cmd As SQLiteCommand = _Conn.CreateCommand
							Cmd.CommandText = "alter table " & TableName & " add " & cols(i)
							' Trailing text of the CREATE statement is stripped: "TEXT);" becomes
							' "TEXT" and "VARCHAR(10));" becomes "VARCHAR(10)", leaving "alter
							' table AlarmLog add  [RecFile] TEXT".
							Cmd.CommandText = Cmd.CommandText.Replace("));", ")")
							Cmd.CommandText = Cmd.CommandText.Replace(");", "")
							Cmd.ExecuteNonQuery()
						End If
					End If
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Used only for files that already existed: a table missing from sqlite_master is created,
	''' while an existing one gets its missing columns added.
	''' </summary>
	Private Sub ChkTable(ByVal TableName As String)
		If IsNothing(_Conn) = False Then
			SyncLock _syncObj
				Dim tblCCnt As Integer = 0
				Dim Cmd As SQLiteCommand = _Conn.CreateCommand
				Cmd.CommandText = "SELECT count(*) FROM sqlite_master WHERE (type = @v1 AND NAME = @v2);"
				Cmd.Parameters.AddWithValue("@v1", "table")
				Cmd.Parameters.AddWithValue("@v2", TableName)

				Dim dr = Cmd.ExecuteReader
				If dr.HasRows Then
					Do While dr.Read
						tblCCnt = CInt(dr.GetValue(0))
						Exit Do
					Loop
				End If
				dr.Close()
				Cmd.Dispose()

				If tblCCnt = 0 Then
					CreateTable(TableName)
				Else
					CheckFields(TableName)
				End If
			End SyncLock
		End If
	End Sub

	Private Sub db_Open()
		' Existence is tested before opening because opening the connection creates an empty file
		' when none exists.
		Dim bDbExist As Boolean = My.Computer.FileSystem.FileExists(_dbName)

		_Conn = New SQLiteConnection("Data Source=" & _dbName)
		_Conn.Open()
		OptimizationConn()

		If bDbExist = False Then
			CreateDB()
		Else
			If IsNothing(_dicTables) = False AndAlso _dicTables.Count > 0 Then
				Dim nK As String
				For Each nK In _dicTables.Keys
					ChkTable(nK)
				Next
			End If
		End If
	End Sub

	Private Sub db_Release()
		If IsNothing(_Conn) = False Then
			SyncLock _syncObj
				' Closing under the lock waits for any query running on another thread to finish.
				_Conn.Close()
				_Conn.Dispose()
				_Conn = Nothing
			End SyncLock
		End If
	End Sub

	Public Structure stAlmLog
		Public RecTime As DateTime
		Public RecFile As String
	End Structure

	''' <summary>
	''' Returns the oldest AlarmLog row; if the table is empty the fields stay at their defaults,
	''' DateTime.MinValue and Nothing.
	''' </summary>
	Public Function QryAlmLogMinDateFile() As stAlmLog
		Dim r As New stAlmLog
		If IsNothing(_Conn) = False Then
			SyncLock _syncObj
				Using Cmd As SQLiteCommand = _Conn.CreateCommand
					Cmd.CommandText = "SELECT StartTime,RecFile FROM AlarmLog ORDER BY StartTime LIMIT 1;"
					Using dr As SQLiteDataReader = Cmd.ExecuteReader
						If dr.HasRows Then
							Do While dr.Read()
								If dr.IsDBNull(0) = False Then r.RecTime = CDate(dr.GetValue(0))
								If dr.IsDBNull(1) = False Then r.RecFile = CStr(dr.GetValue(1))
								Exit Do
							Loop
						End If
					End Using
				End Using
			End SyncLock
		End If
		Return r
	End Function

	''' <summary>
	''' With no connection or no rows the function falls through and returns the default DateTime,
	''' DateTime.MinValue.
	''' </summary>
	Public Function QryAlmLogMinDate() As DateTime
		If IsNothing(_Conn) = False Then
			SyncLock _syncObj
				Using Cmd As SQLiteCommand = _Conn.CreateCommand
					Cmd.CommandText = "SELECT MIN(StartTime) FROM AlarmLog;"
					Using dr As SQLiteDataReader = Cmd.ExecuteReader
						If dr.HasRows Then
							Do While dr.Read()
								If dr.IsDBNull(0) = False Then
									Return CDate(dr.GetValue(0))
								End If
							Loop
						End If
					End Using
				End Using
			End SyncLock
		End If
	End Function

	''' <summary>
	''' Same fallback as QryAlmLogMinDate: no connection or an empty table yields DateTime.MinValue.
	''' </summary>
	Public Function QryAlmLogMaxDate() As DateTime
		If IsNothing(_Conn) = False Then
			SyncLock _syncObj
				Using Cmd As SQLiteCommand = _Conn.CreateCommand
					Cmd.CommandText = "SELECT MAX(StartTime) FROM AlarmLog;"
					Using dr As SQLiteDataReader = Cmd.ExecuteReader
						If dr.HasRows Then
							Do While dr.Read()
								If dr.IsDBNull(0) = False Then
									Return CDate(dr.GetValue(0))
								End If
							Loop
						End If
					End Using
				End Using
			End SyncLock
		End If
	End Function

	Public Function QryAlmLogsOfRange(ByVal StartTime As DateTime, ByVal EndTime As DateTime) As DateTime()
		Dim r() As DateTime = Nothing
		If IsNothing(_Conn) = False Then
			SyncLock _syncObj
				Using Cmd As SQLiteCommand = _Conn.CreateCommand
					' date() reduces StartTime to a yyyy-MM-dd string and the parameters use the
					' same format, so both ends are whole days compared as text and included.
					Cmd.CommandText = "SELECT StartTime FROM AlarmLog WHERE date(StartTime) >= @v1 AND date(StartTime) <= @v2;"
					Cmd.Parameters.AddWithValue("@v1", StartTime.ToString("yyyy-MM-dd"))
					Cmd.Parameters.AddWithValue("@v2", EndTime.ToString("yyyy-MM-dd"))
					Using dr As SQLiteDataReader = Cmd.ExecuteReader
						If dr.HasRows Then
							Dim Lst As New List(Of DateTime)
							Do While dr.Read()
								Dim d As DateTime = CDate(dr.GetValue(0))
								' Time of day is dropped, so rows at 08:00 and 17:30 on the same
								' day become one entry; the result lists distinct days in read
								' order.
								Dim dd As DateTime = New DateTime(d.Year, d.Month, d.Day)
								If Lst.Contains(dd) = False Then Lst.Add(dd)
							Loop
							If Lst.Count > 0 Then
								ReDim r(Lst.Count - 1)
								Lst.CopyTo(r)
							End If
						End If
					End Using
				End Using
			End SyncLock
		End If
		' Nothing when no rows fall in the range, never an empty array.
		Return r
	End Function

	Public Function db_ExecuteNonQuery(ByRef Cmd As SQLiteCommand) As Boolean
		Dim Result As Boolean = False
		Try
			SyncLock _syncObj
				If IsNothing(_Conn) = False Then
					Cmd.Connection = _Conn
					' True only when at least one row changed; DDL, an UPDATE matching nothing, or
					' any exception all give False.
					Result = Cmd.ExecuteNonQuery > 0
				End If
			End SyncLock
		Catch ex As Exception
		End Try
		Return Result
	End Function

	''' <summary>
	''' Clears the grid and adds one row per record, filling cells by ordinal, so the query's
	''' columns must follow grid-column order and number at least as many as the grid has.
	''' </summary>
	Public Sub db_Select(ByRef Cmd As SQLiteCommand, ByRef Dgv As DataGridView)
		If IsNothing(_Conn) = False Then
			SyncLock _syncObj
				Dim Idx As Integer
				Dim cIdx As Integer
				Dgv.Rows.Clear()
				Cmd.Connection = _Conn
				Dim dr As SQLiteDataReader = Cmd.ExecuteReader
				If dr.HasRows Then
					Do While dr.Read
						Idx = Dgv.Rows.Add
						For cIdx = 0 To Dgv.Rows(Idx).Cells.Count - 1
							If dr.IsDBNull(cIdx) Then
								' NULL values show as an empty string instead of DBNull.
								Dgv.Rows(Idx).Cells(cIdx).Value = ""
							Else
								Dgv.Rows(Idx).Cells(cIdx).Value = dr.GetValue(cIdx)
							End If
						Next
					Loop
				End If
				dr.Close()
			End SyncLock
		End If
	End Sub

End Class
