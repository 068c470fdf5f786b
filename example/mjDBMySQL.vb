Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient
Imports mjDBLibBase

' The library's caller for MySQL and MariaDB: mjDBBase's DB-specific members on MySql.Data.
Public Class mjDBMySQL
    Inherits mjDBBase

    ''' <summary>
    ''' Exposes the base connection as its MySql.Data type for Ping, ServerThread and ClearPool,
    ''' which DbConnection lacks.
    ''' </summary>
    Private ReadOnly Property MyConn() As MySqlConnection
        Get
            Return CType(m_Conn, MySqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' A new connection object replaces any earlier one. It starts closed, so KeepDbConn goes
    ''' straight to opening it and raising DbOpend.
    ''' </summary>
    Public Overrides Function DBOpen(ByVal connectionString As String) As Boolean
        m_Conn = New MySqlConnection(connectionString)
        m_eDbKind = enmDbTypes.MySQL
        Return KeepDbConn()
    End Function

    ''' <summary>
    ''' Delegates to the base CloseDB; by default the pool is cleared as well.
    ''' </summary>
    Public Overrides Sub DBClose(Optional ByVal bClearPool As Boolean = True)
        CloseDB(bClearPool)
    End Sub

    ''' <summary>
    ''' Appends the limit to the end of the statement, e.g. "SELECT * FROM t" with 10 gives "SELECT
    ''' * FROM t LIMIT 10", so sSQL must not already end in a LIMIT clause or a semicolon.
    ''' </summary>
    Public Overrides Function GetSQL_Limit(ByVal sSQL As String, ByVal nLimit As Integer) As String
        Return sSQL + " LIMIT " + nLimit.ToString()
    End Function

    Public Overrides Function CreateDbParameter(ByVal name As String, ByVal value As Object) As DbParameter
        Return New MySqlParameter(name, value)
    End Function

    ''' <summary>
    ''' The adapter is bound to the connection current at call time, so DBOpen must have run first.
    ''' </summary>
    Public Overrides Function CreateDataAdapter(ByVal sSQL As String) As DbDataAdapter
        Return New MySqlDataAdapter(sSQL, MyConn)
    End Function

    ''' <summary>
    ''' LAST_INSERT_ID is kept per connection, so it reports inserts made only through this same
    ''' connection.
    ''' </summary>
    Protected Overrides Function GetInsertidSQL() As String
        Return "SELECT LAST_INSERT_ID()"
    End Function

    ''' <summary>
    ''' Only three enmFieldType values have their own SQL type; every other value becomes LONGBLOB.
    ''' nSize is used only for VARCHAR, e.g. 50 gives VARCHAR(50).
    ''' </summary>
    Public Overrides Function AddColumn(ByVal TBLname As String, ByVal FieldName As String, ByVal DType As enmFieldType,
                                        Optional ByVal nSize As Long = 0,
                                        Optional ByVal defVal As Object = Nothing,
                                        Optional ByVal SQL_Update As String = "") As Boolean
        Dim sType As String
        Select Case DType
            Case enmFieldType.DB_INTEGER
                sType = "INT"
            Case enmFieldType.DB_DOUBLE
                sType = "DOUBLE"
            Case enmFieldType.DB_VARCHAR
                sType = "VARCHAR(" + nSize.ToString() + ")"
            Case Else
                sType = "LONGBLOB"
        End Select

        ' The connection is checked before the command is built, and a failed reconnect returns
        ' False with no ALTER sent.
        If KeepDbConn() = False Then Return False
        Dim cmd As DbCommand = m_Conn.CreateCommand()
        cmd.CommandText = "ALTER TABLE " + TBLname + " ADD COLUMN " + FieldName + " " + sType
        ' The default value goes in as a parameter rather than as text, so a Nothing defVal adds
        ' no DEFAULT clause at all.
        If defVal IsNot Nothing Then
            cmd.CommandText += " DEFAULT @defVal"
            cmd.Parameters.Add(CreateDbParameter("@defVal", defVal))
        End If

        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            MessageBox.Show(ex.Message + Environment.NewLine + cmd.CommandText, "AddColumn Error")
            Return False
        Finally
            cmd.Dispose()
        End Try

        ' SQL_Update runs only after the column was added, and its own result does not change the
        ' True returned.
        If SQL_Update <> "" Then ExecuteNonQuery(SQL_Update)
        Return True
    End Function

    Public Overrides Function GetSchema_Tables() As DataTable
        ' In MySql.Data the restriction array is catalog, schema, table; the schema is set to the
        ' connection's current database so that only its tables are listed.
        Return m_Conn.GetSchema("Tables", New String() {Nothing, m_Conn.Database})
    End Function

    Public Overrides Function GetSchema_Fields(ByVal sTableName As String) As DataTable
        Return m_Conn.GetSchema("Columns", New String() {Nothing, m_Conn.Database, sTableName})
    End Function

    Public Overrides Function GetSchema_Indexes(ByVal sTableName As String) As DataTable
        ' MySql.Data's "Indexes" collection fails on MariaDB's SHOW INDEX, so read information_schema.
        Dim da As DbDataAdapter = CreateDataAdapter("SELECT * FROM information_schema.STATISTICS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @table")
        da.SelectCommand.Parameters.Add(CreateDbParameter("@table", sTableName))
        Dim dt As New DataTable()
        da.Fill(dt)
        Return dt
    End Function

    Public Overrides Function CnvSQLData(ByVal sData As String) As String
        ' Escapes the text for use inside a single-quoted SQL literal; the caller still adds the
        ' quotes.
        Return MySqlHelper.EscapeString(sData)
    End Function

    Public Overrides Function DbPing() As Boolean
        Return MyConn.Ping()
    End Function

    ''' <summary>
    ''' ServerThread is the server-side thread id, the same number CONNECTION_ID() returns, which
    ''' the DbOpend event reports as old and new ids.
    ''' </summary>
    Public Overrides Function GetConnectionID() As Integer
        Return MyConn.ServerThread
    End Function

    Public Overrides Sub DbClearPool()
        MySqlConnection.ClearPool(MyConn)
    End Sub

    Public Overrides Function GetNextCodeNum(ByVal sTBL As String, ByVal sField As String, ByVal iCodeLen As Integer,
                                             Optional ByVal sWHERE As String = "") As String
        ' Val of an empty or non-numeric maximum is 0. For example, "0041" with iCodeLen 4 gives
        ' "0042", and an empty table gives "0001".
        Dim nextCode As Long = CLng(Val(GetMaxData(sTBL, sField, sWHERE))) + 1
        Return nextCode.ToString().PadLeft(iCodeLen, "0"c)
    End Function

End Class
