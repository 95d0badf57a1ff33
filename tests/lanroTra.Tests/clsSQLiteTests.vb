''' <summary>
''' The alarm-log database in app.db beside the program, here the test host (one class: the tests
''' share the file, and each removes it after).
''' </summary>
Public Class clsSQLiteTests
    Implements IDisposable
    ''' <summary>
    ''' Each test deletes this file before it starts, and Dispose deletes it again afterwards, so no
    ''' rows or schema carry over between tests that share it.
    ''' </summary>
    Private Shared ReadOnly DbFile As String = IO.Path.Combine(Application.StartupPath, "app.db")
    Private Const AlarmLogV1 As String = "CREATE TABLE AlarmLog ([StartTime] DATETIME, [RecFile] TEXT);"
    ''' <summary>
    ''' This schema is the first one plus a ChNo column; opening a first-schema file with it is
    ''' expected to add the column and keep the old rows.
    ''' </summary>
    Private Const AlarmLogV2 As String = "CREATE TABLE AlarmLog ([StartTime] DATETIME, [RecFile] TEXT, [ChNo] INTEGER);"

    ''' <summary>
    ''' xUnit disposes the test class after each test, and File.Delete does not throw when the file
    ''' is already gone.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(DbFile)
    End Sub

    Private Shared Function Tables(ByVal create As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"AlarmLog", create}}
    End Function

    ''' <summary>
    ''' Row i gets RecFile "rec{i}.avi" and ChNo i, except row 0, whose ChNo is NULL. For example,
    ''' three times give ChNo NULL, 1 and 2.
    ''' </summary>
    Private Shared Function NewDb(ByVal ParamArray times() As DateTime) As clsSQLite
        IO.File.Delete(DbFile)
        Dim db As New clsSQLite(Tables(AlarmLogV2))
        For i As Integer = 0 To times.Length - 1
            Assert.True(Exec(db, "INSERT INTO AlarmLog (StartTime, RecFile, ChNo) VALUES (@p0, @p1, @p2)", times(i), "rec" & i & ".avi", If(i = 0, DBNull.Value, i)))
        Next
        Return db
    End Function

    Private Shared Function Exec(ByVal db As clsSQLite, ByVal sql As String, ByVal ParamArray values() As Object) As Boolean
        Dim cmd As New SQLiteCommand(sql)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return db.db_ExecuteNonQuery(cmd)
    End Function

    <Fact>
    Public Sub TableIsCreatedThenGainsTheNewColumn()
        Dim first As New DateTime(2024, 3, 1, 8, 0, 0)
        IO.File.Delete(DbFile)
        Using db As New clsSQLite(Tables(AlarmLogV1))
            Assert.True(Exec(db, "INSERT INTO AlarmLog (StartTime, RecFile) VALUES (@p0, @p1)", first, "a.avi"))
            ' The first-schema table has no ChNo column, so this insert is expected to fail and
            ' return False.
            Assert.False(Exec(db, "INSERT INTO AlarmLog (StartTime, RecFile, ChNo) VALUES (@p0, @p1, @p2)", first, "a.avi", 3))
        End Using
        Using db As New clsSQLite(Tables(AlarmLogV2))
            Assert.True(Exec(db, "INSERT INTO AlarmLog (StartTime, RecFile, ChNo) VALUES (@p0, @p1, @p2)", first.AddDays(1), "b.avi", 3))
            ' The row from the first open still holds the earliest time after the column is added.
            Assert.Equal(first, db.QryAlmLogMinDate)
        End Using
    End Sub

    <Fact>
    Public Sub AlarmLogDatesAndDayRanges()
        Using db As clsSQLite = NewDb(New DateTime(2024, 3, 5, 10, 0, 0), New DateTime(2024, 3, 1, 17, 30, 0),
                                      New DateTime(2024, 3, 1, 8, 0, 0), New DateTime(2024, 3, 9, 23, 59, 0))
            Assert.Equal(New DateTime(2024, 3, 1, 8, 0, 0), db.QryAlmLogMinDate)
            Assert.Equal(New DateTime(2024, 3, 9, 23, 59, 0), db.QryAlmLogMaxDate)
            ' The earliest time is the third argument, index 2, which names the file.
            Assert.Equal("rec2.avi", db.QryAlmLogMinDateFile.RecFile)
            ' Whole days at both ends, each day once.
            Dim days() As DateTime = db.QryAlmLogsOfRange(New DateTime(2024, 3, 1, 12, 0, 0), New DateTime(2024, 3, 9, 0, 0, 0))
            ' The range starts at noon and ends at midnight, yet March 1 and March 9 both count.
            ' March 1 has two alarms but appears once.
            Assert.Equal({New DateTime(2024, 3, 1), New DateTime(2024, 3, 5), New DateTime(2024, 3, 9)}, days.OrderBy(Function(d) d))
            ' A range with no alarms gives Nothing, not an empty array.
            Assert.Null(db.QryAlmLogsOfRange(New DateTime(2024, 3, 2), New DateTime(2024, 3, 4)))
        End Using
        IO.File.Delete(DbFile)
        Using db As New clsSQLite(Tables(AlarmLogV2))
            ' An empty table reports DateTime.MinValue.
            Assert.Equal(DateTime.MinValue, db.QryAlmLogMaxDate)
        End Using
    End Sub

    <Fact>
    Public Sub SelectFillsTheGridByPosition()
        Using db As clsSQLite = NewDb(New DateTime(2024, 3, 1, 8, 0, 0), New DateTime(2024, 3, 2, 9, 0, 0)),
              grid As New DataGridView
            grid.Columns.Add("file", "File")
            grid.Columns.Add("ch", "Channel")
            ' This stale row must be cleared by db_Select.
            grid.Rows.Add("old", "row")
            db.db_Select(New SQLiteCommand("SELECT RecFile, ChNo, StartTime FROM AlarmLog ORDER BY StartTime"), grid)
            Assert.Equal(2, grid.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            ' Columns fill by position, so the third selected field has no grid column. Row 0's
            ' NULL ChNo is expected to read back as an empty string.
            Assert.Equal({"rec0.avi", "", "rec1.avi", "1"}, {grid.Rows(0).Cells(0).Value, grid.Rows(0).Cells(1).Value,
                                                            grid.Rows(1).Cells(0).Value, grid.Rows(1).Cells(1).Value}.Select(Function(v) CStr(v)))
        End Using
    End Sub
End Class
