Imports System
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient
Imports mjDBExample
Imports Xunit

' Each job of mjDBBase through the example's mjDBMySQL, against the MariaDB that .ci/mariadb starts.
Public Class mjDBBaseTests
    Implements IDisposable

    ''' <summary>
    ''' With no arguments this resolves to MJDB_CONN or the fixed local string, the same as the
    ''' example program.
    ''' </summary>
    Private ReadOnly Conn As String = Program.ConnString(New String() {})
    Private ReadOnly db As New mjDBMySQL()
    Private ReadOnly opened As New List(Of mjDBBase.DbOpendEventArgs)

    Public Sub New()
        ' The handler is added before DBOpen so that the first open's event is recorded too.
        AddHandler db.DbOpend, Sub(s, e) opened.Add(e)
        Assert.True(db.DBOpen(Conn))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        db.CloseDB()
    End Sub

    ' A table of its own: id AUTO_INCREMENT, seq INT, name VARCHAR, pic LONGBLOB, with the given rows.
    Private Sub NewTable(ByVal tbl As String, ByVal ParamArray rows As String())
        ' Each test rebuilds its own table by name, so tests do not share rows.
        db.ExecuteNonQuery("DROP TABLE IF EXISTS " + tbl)
        db.ExecuteNonQuery("CREATE TABLE " + tbl + " (id INT AUTO_INCREMENT PRIMARY KEY, seq INT, name VARCHAR(50), pic LONGBLOB)")
        For Each row As String In rows
            db.ExecuteNonQuery("INSERT INTO " + tbl + " (seq, name) VALUES (" + row + ")")
        Next
    End Sub

    ' Runs the job on a thread of its own whose timer closes each MessageBox; returns their captions.
    Private Function Boxes(ByVal job As Action) As List(Of String)
        ' A Forms timer ticks only while its thread pumps messages, and a modal MessageBox runs
        ' such a loop. So each box opened by the job is caught by a tick, its caption recorded,
        ' and the box closed.
        Dim captions As New List(Of String)
        Dim err As Exception = Nothing
        Dim worker As New Thread(
            Sub()
                Dim closer As New Windows.Forms.Timer() With {.Interval = 300}
                AddHandler closer.Tick, Sub()
                                            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                                captions.Add(f.Text)
                                                f.Close()
                                            Next
                                        End Sub
                closer.Start()
                Try
                    job()
                Catch ex As Exception
                    err = ex
                End Try
                closer.Stop()
            End Sub)
        ' As a background thread, a job stuck past the 60-second wait cannot keep the test process
        ' alive.
        worker.IsBackground = True
        worker.Start()
        Assert.True(worker.Join(60000), "the job did not return")
        ' An exception from the job is rethrown here as a failed assertion instead of being lost
        ' on the worker thread.
        Assert.Null(err)
        Return captions
    End Function

    <Fact>
    Public Sub Test01_DBOpen()
        Assert.True(db.IsDBOpened)
        ' Exactly one DbOpend event was raised, and its new id matches the server's own connection
        ' id.
        Assert.Equal(db.GetConnectionID(), opened.Single().NewConnectionID)
        Assert.Equal(CInt(db.ExecuteScalar("SELECT CONNECTION_ID()")), opened.Single().NewConnectionID)

        Dim cancelled As New mjDBMySQL()
        ' Cancelling in the handler makes DBOpen return False and leaves the connection closed.
        AddHandler cancelled.DbOpend, Sub(s, e) e.Cancel = True
        Assert.False(cancelled.DBOpen(Conn))
        Assert.False(cancelled.IsDBOpened)

        Dim wrong As New MySqlConnectionStringBuilder(Conn) With {.Password = "wrong"}
        Dim result As Boolean = True
        ' A wrong password shows exactly one connect box and returns False.
        Assert.Equal({"DB Connect Error"}, Boxes(Sub() result = New mjDBMySQL().DBOpen(wrong.ConnectionString)))
        Assert.False(result)
    End Sub

    <Fact>
    Public Sub Test02_ExecuteNonQuery_ExecuteScalar()
        NewTable("t02")
        Assert.Equal(2, db.ExecuteNonQuery("INSERT INTO t02 (seq, name) VALUES (1, 'a'), (2, 'b')"))
        Assert.Equal(1, db.ExecuteNonQuery("UPDATE t02 SET name = 'c' WHERE seq = 2"))
        Assert.Equal("c", db.ExecuteScalar("SELECT name FROM t02 WHERE seq = 2"))
        ' No matching row gives "", the same as a NULL result.
        Assert.Equal("", db.ExecuteScalar("SELECT name FROM t02 WHERE seq = 9"))
        Dim result As Integer = 0
        ' An unknown column shows one box captioned with the method name, and -1 is returned.
        Assert.Equal({"ExecuteNonQuery Error"}, Boxes(Sub() result = db.ExecuteNonQuery("INSERT INTO t02 (nosuch) VALUES (1)")))
        Assert.Equal(-1, result)
    End Sub

    <Fact>
    Public Sub Test03_ExecuteReader_GetDataTable()
        NewTable("t03", "1, 'a'", "2, 'b'")
        Dim sdr As DbDataReader = Nothing
        Assert.True(db.ExecuteReader("SELECT name FROM t03 ORDER BY seq", sdr))
        Dim names As New List(Of String)
        While sdr.Read()
            names.Add(sdr.GetString(0))
        End While
        sdr.Close()
        Assert.Equal({"a", "b"}, names)

        Dim dt = db.GetDataTable("SELECT seq, name FROM t03 ORDER BY seq")
        Assert.Equal({"a", "b"}, dt.Rows.Cast(Of Data.DataRow)().Select(Function(r) CStr(r("name"))))
    End Sub

    <Fact>
    Public Sub Test04_GetInsertID()
        NewTable("t04", "1, 'a'", "2, 'b'")
        ' NewTable inserts one row per statement, so the last id is the second row's, 2.
        Assert.Equal(2, db.GetInsertID())
        ' An explicit id does not change LAST_INSERT_ID, but it moves the counter, so the next
        ' generated id is 41.
        db.ExecuteNonQuery("INSERT INTO t04 (id, seq) VALUES (40, 3)")
        db.ExecuteNonQuery("INSERT INTO t04 (seq) VALUES (4)")
        Assert.Equal(41, db.GetInsertID())
    End Sub

    <Fact>
    Public Sub Test05_GetRowCount_GetMaxData()
        NewTable("t05", "1, 'a'", "3, 'c'", "2, 'b'")
        Assert.Equal(3, db.GetRowCount("t05"))
        Assert.Equal(2, db.GetRowCount("t05", "seq >= 2"))
        Assert.Equal("c", db.GetMaxData("t05", "name"))
        ' Rows with seq below 3 are a and b, so the string maximum is b.
        Assert.Equal("b", db.GetMaxData("t05", "name", "seq < 3"))
        Assert.Equal("", db.GetMaxData("t05", "name", "seq > 3"))
    End Sub

    <Fact>
    Public Sub Test06_GetNextSeq()
        NewTable("t06")
        Assert.Equal(1, db.GetNextSeq("t06", "seq"))
        db.ExecuteNonQuery("INSERT INTO t06 (seq, name) VALUES (4, 'a'), (7, 'b')")
        Assert.Equal(8, db.GetNextSeq("t06", "seq"))
        ' Only the row with name 'a' counts (maximum 4), which is below the limit 5, so the result
        ' is 5.
        Assert.Equal(5, db.GetNextSeq("t06", "seq", "name = 'a'", 5))
        Dim result As Integer = 0
        ' A maximum of 7 is not below the limit 7, so the uncaptioned box appears and -1 is
        ' returned.
        Assert.Equal({""}, Boxes(Sub() result = db.GetNextSeq("t06", "seq", "", 7)))
        Assert.Equal(-1, result)
        result = 0
        Assert.Equal({"GetNextSeq Error"}, Boxes(Sub() result = db.GetNextSeq("t06", "seq", "nosuch = 1")))
        Assert.Equal(-1, result)
    End Sub

    <Fact>
    Public Sub Test07_IsUniq()
        ' The doubled quote stores the text it's.
        NewTable("t07", "1, 'a'", "2, 'it''s'")
        Assert.True(db.IsUniq("t07", "name", "", ""))
        Assert.True(db.IsUniq("t07", "name", "z", ""))
        Assert.False(db.IsUniq("t07", "name", "it's", ""))
        ' The extra WHERE narrows the search: a is found with seq 1 but not with seq 2.
        Assert.False(db.IsUniq("t07", "name", "a", "seq = 1"))
        Assert.True(db.IsUniq("t07", "name", "a", "seq = 2"))
        Dim result As Boolean = True
        Assert.Equal({"GetRowCount Error"}, Boxes(Sub() result = db.IsUniq("t07", "name", "z", "nosuch = 1")))
        Assert.False(result)
    End Sub

    <Fact>
    Public Sub Test08_ValidateForeignKey()
        NewTable("t08", "1, 'apple'", "2, 'banana'")
        Assert.False(db.ValidateForeignKey("t08", "name", "apple", True, showMsg:=False))
        Assert.True(db.ValidateForeignKey("t08", "name", "cherry", True, showMsg:=False))
        Assert.False(db.ValidateForeignKey("t08", "seq", "2", False, showMsg:=False))
        ' No row has both seq 2 and name apple, so the value counts as free.
        Assert.True(db.ValidateForeignKey("t08", "seq", "2", False, showMsg:=False, sAddWhere:="name = 'apple'"))
        Assert.False(db.ValidateForeignKey("t08", "name", "ban%", True, showMsg:=False, isLikeOP:=True))
        Assert.True(db.ValidateForeignKey("t08", "name", "ch%", True, showMsg:=False, isLikeOP:=True))
        Dim result As Boolean = True
        ' With the default showMsg and a title, one in-use box is shown.
        Assert.Single(Boxes(Sub() result = db.ValidateForeignKey("t08", "seq", "1", False, "orders")))
        Assert.False(result)
        db.CloseDB()
        ' A failed ping is not needed here: the connection is closed, so the next KeepDbConn must
        ' reopen with this wrong password.
        db.DBConn.ConnectionString = New MySqlConnectionStringBuilder(Conn) With {.Password = "wrong"}.ConnectionString
        result = True
        ' With showMsg off, the only box is the connect error; GetRowCount's -1 makes the result
        ' False.
        Assert.Equal({"DB Connect Error"}, Boxes(Sub() result = db.ValidateForeignKey("t08", "seq", "9", False, showMsg:=False)))
        Assert.False(result)
    End Sub

    <Fact>
    Public Sub Test09_BlobUpdate()
        NewTable("t09", "1, 'a'", "2, 'b'")
        Using img As New Bitmap(8, 8)
            Assert.True(db.BlobUpdate("t09", "pic", "seq = 1", img))
        End Using
        Dim jpeg = CType(db.GetDataTable("SELECT pic FROM t09 WHERE seq = 1").Rows(0)(0), Byte())
        ' Compares the first two stored bytes with a fixed signature, showing that the image was
        ' written as encoded data.
        Assert.Equal(New Byte() {&HFF, &HD8}, jpeg.Take(2).ToArray())

        Dim file As String = Path.GetTempFileName()
        Dim data As Byte() = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 256)).ToArray()
        IO.File.WriteAllBytes(file, data)
        Assert.True(db.BlobUpdate("t09", "pic", "seq = 2", file))
        Assert.Equal(data, CType(db.GetDataTable("SELECT pic FROM t09 WHERE seq = 2").Rows(0)(0), Byte()))

        Dim result As Boolean = True
        Assert.Equal({"SQL ImageUpdate Error"}, Boxes(Sub() result = db.BlobUpdate("t09", "pic", "seq = 2", file + ".missing")))
        Assert.False(result)
        result = True
        ' An extra argument of 2999, against the file's 3000 bytes, also ends in the error box and
        ' False.
        Assert.Equal({"SQL ImageUpdate Error"}, Boxes(Sub() result = db.BlobUpdate("t09", "pic", "seq = 2", file, 2999)))
        Assert.False(result)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Test10_KeepDbConn_AfterKill()
        ' A second connection kills the given server id after 1.5 seconds, while the 20-second
        ' query is still running on it.
        Dim KillSoon = Function(id As Integer) New Thread(
            Sub()
                Thread.Sleep(1500)
                Using k As New MySqlConnection(Conn)
                    k.Open()
                    Dim cmd As New MySqlCommand("KILL @id", k)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
            End Sub)
        Dim oldID As Integer = db.GetConnectionID()
        Dim killer As Thread = KillSoon(oldID)
        killer.Start()
        Dim scalar As String = Nothing
        ' The killed query takes the fatal-error path: no box, a reconnect, and "".
        Assert.Empty(Boxes(Sub() scalar = db.ExecuteScalar("SELECT SLEEP(20)")))
        killer.Join()
        Assert.Equal("", scalar)

        Assert.True(db.IsDBOpened)
        ' The reconnect raised a second DbOpend event, whose old id is the killed connection's id.
        Assert.Equal(2, opened.Count)
        Assert.Equal(oldID, opened(1).OldConnectionID)
        Assert.NotEqual(opened(1).OldConnectionID, opened(1).NewConnectionID)
        Assert.Equal("1", db.ExecuteScalar("SELECT 1"))

        killer = KillSoon(db.GetConnectionID())
        killer.Start()
        Dim count As Integer = 0
        ' The same kill during ExecuteNonQuery gives no box and -1 after reconnecting.
        Assert.Empty(Boxes(Sub() count = db.ExecuteNonQuery("DO SLEEP(20)")))
        killer.Join()
        Assert.Equal(-1, count)
    End Sub

    <Fact>
    Public Sub Test11_CloseDB_GetSchema_Restrictions()
        Assert.True(db.GetSchema_Restrictions().Rows.Count > 0)
        ' CloseDB leaves the connection closed, so IsDBOpened reports False.
        db.CloseDB()
        Assert.False(db.IsDBOpened)
    End Sub

    <Fact>
    Public Sub Test12_ExecuteScalar_BadSql()
        Dim result As String = Nothing
        ' A syntax error is not fatal, so it shows the box captioned GetSqlScalar Error and
        ' returns "".
        Assert.Equal({"GetSqlScalar Error"}, Boxes(Sub() result = db.ExecuteScalar("SELECT FROM nowhere")))
        Assert.Equal("", result)
    End Sub

End Class
