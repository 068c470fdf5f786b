Imports System
Imports System.Data.Common
Imports System.Drawing

' The example caller: opens MariaDB through mjDBMySQL and prints what mjDBBase returns.
Public Module Program

    ' The first argument, else MJDB_CONN, else the local MariaDB that .ci/mariadb starts.
    Public Function ConnString(ByVal args As String()) As String
        If args.Length > 0 Then Return args(0)
        Dim sConn As String = Environment.GetEnvironmentVariable("MJDB_CONN")
        If String.IsNullOrEmpty(sConn) Then sConn = "Server=127.0.0.1;Port=3306;Database=mjdb;Uid=mjdb;Pwd=mjdb;SslMode=None"
        Return sConn
    End Function

    Public Sub Main(ByVal args As String())
        ' DBOpen sets the connection and opens it through KeepDbConn; a failed open ends the
        ' process with exit code 1.
        Dim db As New mjDBMySQL()
        If db.DBOpen(ConnString(args)) = False Then Environment.Exit(1)

        ' The table is dropped and rebuilt on each run, so the ids and counts printed below always
        ' start from an empty table.
        db.ExecuteNonQuery("DROP TABLE IF EXISTS sample")
        db.ExecuteNonQuery("CREATE TABLE sample (id INT AUTO_INCREMENT PRIMARY KEY, seq INT, name VARCHAR(50), pic LONGBLOB)")
        ' A two-row insert prints 2, the affected-row count that ExecuteNonQuery returns.
        Console.WriteLine("ExecuteNonQuery: " & db.ExecuteNonQuery("INSERT INTO sample (seq, name) VALUES (1, 'apple'), (2, 'banana')"))
        db.ExecuteNonQuery("INSERT INTO sample (seq, name) VALUES (3, 'cherry')")
        ' Prints 3: cherry's id, from the last single-row insert on this same connection.
        Console.WriteLine("GetInsertID: " & db.GetInsertID())
        Console.WriteLine("ExecuteScalar: " & db.ExecuteScalar("SELECT name FROM sample WHERE seq = 2"))
        ' Prints 3 rows in all and 2 rows with seq > 1 (banana and cherry).
        Console.WriteLine("GetRowCount: " & db.GetRowCount("sample") & ", WHERE seq > 1: " & db.GetRowCount("sample", "seq > 1"))
        ' MAX(seq) is 3, so GetNextSeq prints 4.
        Console.WriteLine("GetNextSeq: " & db.GetNextSeq("sample", "seq"))
        ' MAX on a VARCHAR column compares strings, so this prints cherry.
        Console.WriteLine("GetMaxData: " & db.GetMaxData("sample", "name"))
        Console.WriteLine("GetDataTable: " & db.GetDataTable("SELECT * FROM sample").Rows.Count & " rows")

        Dim sdr As DbDataReader = Nothing
        ' The reader holds the connection until it is closed, so it must be closed before any
        ' later command runs on the same connection.
        If db.ExecuteReader("SELECT name FROM sample ORDER BY seq", sdr) Then
            While sdr.Read()
                Console.WriteLine("ExecuteReader: " & sdr.GetString(0))
            End While
            sdr.Close()
        End If

        ' apple already exists, so it prints False; durian does not, so it prints True.
        Console.WriteLine("IsUniq apple: " & db.IsUniq("sample", "name", "apple", "") & ", durian: " & db.IsUniq("sample", "name", "durian", ""))
        ' No row has seq 9, so the value counts as unused and this prints True.
        Console.WriteLine("ValidateForeignKey seq 9: " & db.ValidateForeignKey("sample", "seq", "9", False))
        Using img As New Bitmap(16, 16)
            Console.WriteLine("BlobUpdate (Image): " & db.BlobUpdate("sample", "pic", "seq = 1", img))
        End Using
        ' The second argument, when given, is a file path whose bytes go into banana's pic column.
        If args.Length > 1 Then
            Console.WriteLine("BlobUpdate (file): " & db.BlobUpdate("sample", "pic", "seq = 2", args(1)))
        End If
        ' SUM skips rows whose pic is still NULL, so only the stored blobs are counted.
        Console.WriteLine("BLOB bytes: " & db.ExecuteScalar("SELECT SUM(LENGTH(pic)) FROM sample"))

        db.CloseDB()
    End Sub

End Module
