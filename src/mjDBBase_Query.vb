Imports System
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.Common

Partial Public MustInherit Class mjDBBase

    Public Function GetSchema_Restrictions() As DataTable
        Return m_Conn.GetSchema("Restrictions")
    End Function

    ''' <summary>
    ''' Only the Open state counts; Closed, Connecting or Broken states, and a Nothing connection,
    ''' all give False.
    ''' </summary>
    Public ReadOnly Property IsDBOpened() As Boolean
        Get
            If m_Conn Is Nothing Then Return False
            If m_Conn.State = ConnectionState.Open Then Return True
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Returns the first column of the first row as text; no row or a failure gives "". A "Fatal
    ''' error encountered" message, seen when the server drops the connection, shows no box on
    ''' MySQL, blocks until KeepDbConn reconnects (retrying once per second), then returns "".
    ''' </summary>
    Public Function ExecuteScalar(ByVal sSQL As String) As String
        Dim objVal As Object
        If KeepDbConn() = False Then Return ""
        Dim cmd As DbCommand = m_Conn.CreateCommand()
        cmd.CommandText = sSQL
        Try
            objVal = cmd.ExecuteScalar()
            If objVal Is Nothing Then Return ""
            Return objVal.ToString()
        Catch ex As Exception
            If ex.Message.StartsWith("Fatal error encountered") = False Then
                MessageBox.Show(ex.Message + Environment.NewLine + sSQL, "GetSqlScalar Error")
            End If

            If DataBaseKind = enmDbTypes.MySQL And ex.Message.StartsWith("Fatal error encountered") Then
                Do
                    If KeepDbConn() = True Then Exit Do
                    System.Threading.Thread.Sleep(1000)
                Loop
            Else
                If objVal Is Nothing Then Return ""
                Return objVal.ToString()
            End If
        Finally
            cmd.Dispose()
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' On success sdr holds an open reader that the caller must close. The command is built before
    ''' the connection check, and the fatal-error path reconnects and then falls off the end, which
    ''' returns False.
    ''' </summary>
    Public Function ExecuteReader(ByVal sSQL As String, ByRef sdr As DbDataReader) As Boolean
        Dim cmd As DbCommand = m_Conn.CreateCommand()
        cmd.CommandText = sSQL
        If KeepDbConn() = False Then Return False

        Try
            sdr = cmd.ExecuteReader()
            Return True
        Catch ex As Exception
            If ex.Message.StartsWith("Fatal error encountered") = False Then
                MessageBox.Show(ex.Message + Environment.NewLine + sSQL, "ExecuteReader Error")
            End If

            If DataBaseKind = enmDbTypes.MySQL And ex.Message.StartsWith("Fatal error encountered") Then
                Do
                    If KeepDbConn() = True Then Exit Do
                    System.Threading.Thread.Sleep(1000)
                Loop
            Else
                Return False
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns the affected-row count, or -1 when the connection cannot be kept, when the statement
    ''' fails, or after a fatal-error reconnect.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sSQL As String) As Integer
        Dim cmd As DbCommand = m_Conn.CreateCommand()
        cmd.CommandText = sSQL
        If KeepDbConn() = False Then Return -1

        Try
            Return cmd.ExecuteNonQuery()
        Catch ex As Exception
            If ex.Message.StartsWith("Fatal error encountered") = False Then
                MessageBox.Show(ex.Message + Environment.NewLine + sSQL, "ExecuteNonQuery Error")
            End If

            If DataBaseKind = enmDbTypes.MySQL And ex.Message.StartsWith("Fatal error encountered") Then
                Do
                    If KeepDbConn() = True Then Exit Do
                    System.Threading.Thread.Sleep(1000)
                Loop
            Else
                Return -1
            End If
        Finally
            cmd.Dispose()
        End Try
        Return -1

    End Function

    ''' <summary>
    ''' Returns Nothing when the connection cannot be kept, on any failure, and, by falling off the
    ''' end, after a fatal-error reconnect.
    ''' </summary>
    Public Function GetDataTable(ByVal sSQL As String) As DataTable
        Dim da As DbDataAdapter = CreateDataAdapter(sSQL)
        Dim dt As DataTable
        If KeepDbConn() = False Then Return Nothing

        dt = New DataTable()

        Try
            da.Fill(dt)
            Return dt
        Catch ex As Exception

            If ex.Message.StartsWith("Fatal error encountered") = False Then
                MessageBox.Show(ex.Message + Environment.NewLine + sSQL, "GetDataTable Error")
            End If

            If DataBaseKind = enmDbTypes.MySQL And ex.Message.StartsWith("Fatal error encountered") Then
                Do
                    If KeepDbConn() = True Then Exit Do
                    System.Threading.Thread.Sleep(1000)
                Loop
            Else
                Return Nothing
            End If

        End Try

    End Function

    '/////////////////////////////////////
    ' Auto Increment된 seq반환 용
    ' DB 별 차이 클래스 내부에서 처리
    Public Function GetInsertID() As Integer
        ' There is no KeepDbConn call here: a reconnect would open a new server connection whose
        ' last insert id is unrelated, so this runs on the connection as it stands.
        Dim cmd As DbCommand = m_Conn.CreateCommand()
        Dim objVal As Object

        Dim sSQL As String = GetInsertidSQL()

        cmd.CommandText = sSQL

        Try
            objVal = cmd.ExecuteScalar()
            ' NULL or no value gives 0, and so does any failure, after a box.
            If objVal Is Nothing OrElse IsDBNull(objVal) Then
                Return 0
            Else
                Return CInt(objVal)
            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message + Environment.NewLine + sSQL, "GetInsertID Error")
            Return 0
        Finally
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' sTBL and sWHERE are pasted into the SQL text as given, so callers must escape any values
    ''' inside sWHERE, as IsUniq and ValidateForeignKey do. Returns -1 when the connection or the
    ''' query fails; callers treat any non-zero count as a match.
    ''' </summary>
    Public Function GetRowCount(ByVal sTBL As String, Optional ByVal sWHERE As String = "") As Integer
        Dim cmd As DbCommand = m_Conn.CreateCommand()
        Dim sSQL As String = "SELECT COUNT(*) FROM " + sTBL
        Dim objVal As Object

        If sWHERE <> "" Then
            sSQL += " WHERE " + sWHERE
        End If

        cmd.CommandText = sSQL
        If KeepDbConn() = False Then Return -1

        Try
            objVal = cmd.ExecuteScalar()
            If objVal Is Nothing OrElse IsDBNull(objVal) Then
                Return 0
            Else
                Return CInt(objVal)
            End If

        Catch ex As Exception
            If ex.Message.StartsWith("Fatal error encountered") = False Then
                MessageBox.Show(ex.Message + Environment.NewLine + sSQL, "GetRowCount Error")
            End If

            If DataBaseKind = enmDbTypes.MySQL And ex.Message.StartsWith("Fatal error encountered") Then
                Do
                    If KeepDbConn() = True Then Exit Do
                    System.Threading.Thread.Sleep(1000)
                Loop
            Else
                Return -1
            End If

        Finally
            cmd.Dispose()
        End Try
        Return -1

    End Function

    ''' <summary>
    ''' For example, a maximum of 7 with no limit gives 8; with limitNum 7 the maximum is not below
    ''' the limit, so a box is shown and -1 is returned. An empty table, or a WHERE that matches no
    ''' rows, gives 1.
    ''' </summary>
    Public Function GetNextSeq(ByVal sTBL As String, ByVal sField As String, Optional ByVal sWHERE As String = "", Optional ByVal limitNum As Integer = -1) As Integer
        Dim cmd As DbCommand = m_Conn.CreateCommand()
        Dim objVal As Object

        Dim sSQL As String = "SELECT MAX(" + sField + ") FROM " + sTBL

        If sWHERE <> "" Then
            sSQL += " WHERE " + sWHERE
        End If

        cmd.CommandText = sSQL
        If KeepDbConn() = False Then Return -1

        Try
            objVal = cmd.ExecuteScalar()
            If objVal Is Nothing OrElse IsDBNull(objVal) Then
                Return 1
            Else
                Dim nextSeq As Integer = CInt(objVal)

                If limitNum = -1 OrElse nextSeq < limitNum Then
                    Return nextSeq + 1
                Else
                    ' This box has no caption, so tests can tell it apart from the error boxes,
                    ' which carry the method name as their caption.
                    MessageBox.Show("등록건수가 한계를 초과하였습니다. (" + sTBL + "." + sField + ")")
                    Return -1
                End If
            End If

        Catch ex As Exception
            If ex.Message.StartsWith("Fatal error encountered") = False Then
                MessageBox.Show(ex.Message + Environment.NewLine + sSQL, "GetNextSeq Error")
            End If

            If DataBaseKind = enmDbTypes.MySQL And ex.Message.StartsWith("Fatal error encountered") Then
                Do
                    If KeepDbConn() = True Then Exit Do
                    System.Threading.Thread.Sleep(1000)
                Loop
            Else
                Return -1
            End If
        Finally
            cmd.Dispose()
        End Try
        Return -1

    End Function

    ''' <summary>
    ''' Returns the maximum converted to text, so a VARCHAR column gives the highest string. ""
    ''' means NULL (no matching rows) as well as failure; the two cannot be told apart.
    ''' </summary>
    Public Function GetMaxData(ByVal sTBL As String, ByVal sField As String, Optional ByVal sWHERE As String = "") As String
        Dim cmd As DbCommand = m_Conn.CreateCommand()
        Dim objVal As Object

        Dim sSQL As String = "SELECT MAX(" + sField + ") FROM " + sTBL

        If sWHERE <> "" Then
            sSQL += " WHERE " + sWHERE
        End If

        cmd.CommandText = sSQL
        If KeepDbConn() = False Then Return ""

        Try
            objVal = cmd.ExecuteScalar()
            If objVal Is Nothing OrElse IsDBNull(objVal) Then
                Return ""
            Else
                Return objVal.ToString()
            End If

        Catch ex As Exception
            If ex.Message.StartsWith("Fatal error encountered") = False Then
                MessageBox.Show(ex.Message + Environment.NewLine + sSQL, "GetMaxData Error")
            End If

            If DataBaseKind = enmDbTypes.MySQL And ex.Message.StartsWith("Fatal error encountered") Then
                Do
                    If KeepDbConn() = True Then Exit Do
                    System.Threading.Thread.Sleep(1000)
                Loop
            Else
                If objVal Is Nothing Then Return ""
                Return objVal.ToString()
            End If

        Finally
            cmd.Dispose()
        End Try
        Return ""

    End Function

    Private Function GetNextPrefixCode(ByVal sTBL As String, ByVal sField As String, ByVal iCodeLen As Integer,
                                       Optional ByVal sPreFix As String = "",
                                       Optional ByVal sWHERE As String = "") As Integer
        Dim iSeq As Integer = 0



        Return iSeq
    End Function

    ''' <summary>
    ''' Returns True only when no row matches, meaning the value is free to delete. Any non-zero
    ''' count gives False, and that includes GetRowCount's -1 on a failed query or connection.
    ''' </summary>
    Public Function ValidateForeignKey(ByVal tblName As String, ByVal fieldName As String,
                                       ByVal findText As String, ByVal isStringType As Boolean,
                                       Optional ByVal sTitle As String = "",
                                       Optional ByVal showMsg As Boolean = True,
                                       Optional ByVal sAddWhere As String = "",
                                       Optional ByVal isLikeOP As Boolean = False) As Boolean

        Dim sQuo As String
        Dim sValue As String
        Dim dNum As Decimal

        ' A value is left unquoted only if it is not flagged as a string and parses as an
        ' invariant-culture decimal with only a sign and a point. "9" gives seq = 9, while "1,000"
        ' or "abc" are escaped and quoted.
        If isStringType Then
            sQuo = "'"
            sValue = CnvSQLData(findText)
        ElseIf Decimal.TryParse(findText, System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint,
                                System.Globalization.CultureInfo.InvariantCulture, dNum) Then
            sQuo = ""
            sValue = findText
        Else
            sQuo = "'"
            sValue = CnvSQLData(findText)
        End If

        Dim sSQL As String
        ' The LIKE form always quotes and escapes findText and ignores isStringType; % and _ in
        ' findText act as wildcards.
        If isLikeOP = False Then
            sSQL = fieldName + " = " & sQuo + sValue + sQuo
        Else
            sSQL = fieldName + " LIKE '" + CnvSQLData(findText) + "'"
        End If

        If sAddWhere <> "" Then
            sSQL += " AND " + sAddWhere
        End If

        If GetRowCount(tblName, sSQL) <> 0 Then
            ' The message names sTitle when one is given.
            If showMsg Then
                If sTitle <> "" Then
                    MessageBox.Show("해당 데이터가 「" + sTitle + "」에서 사용중이기 때문에 삭제할 수 없습니다.")
                Else
                    MessageBox.Show("해당 데이터가 사용중이기 때문에 삭제할 수 없습니다.")
                End If
            End If
            Return False
        End If

        Return True

    End Function

    Public Function IsUniq(ByVal sTBL As String, ByVal sFID As String, ByVal sData As String, ByVal sWHERE As String) As Boolean

        ' An empty value is always reported unique, and the table is not queried.
        If sData = "" Then
            Return True
        Else
            ' The value is always compared as an escaped string literal, so it works for text such
            ' as "it's".
            Dim sSQL As String = sFID + "='" + CnvSQLData(sData) + "'"
            If sWHERE <> "" Then
                sSQL += " AND " + sWHERE
            End If
            ' A GetRowCount failure returns -1, which is not 0, so errors report the value as not
            ' unique.
            If GetRowCount(sTBL, sSQL) = 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Starts at construction time; it holds the time of the previous KeepDbConn call, not the last
    ''' successful ping.
    ''' </summary>
    Private m_lastKeepDbCheck As DateTime = DateTime.Now

    '/////////////////////////////////////
    ' DB연결이 유지되었는지 확인하고 안되었으면 DB연결복구 시도 
    Public Function KeepDbConn(Optional ByVal _isSilent As Boolean = False) As Boolean
        Dim ts As TimeSpan = (DateTime.Now - m_lastKeepDbCheck)
        m_lastKeepDbCheck = DateTime.Now

        If Me.DBConn.State = ConnectionState.Open Then
            If ts.TotalMinutes <= 3 Or DbPing() Then
                Return True
            End If

            ' Clearing the pool keeps the reopen below from receiving the same dead pooled
            ' connection again.
            CloseDB(True)
        End If

        Return OpenDbCore(True, _isSilent)

    End Function


    Public Sub CloseDB(Optional ByVal bClearPool As Boolean = True)
        ' Closing an already closed connection is a no-op, so CloseDB may be called more than
        ' once.
        If DBConn.State = ConnectionState.Closed Then Exit Sub

        GetConnectionID()

        DBConn.Close()
        If bClearPool Then DbClearPool()

    End Sub


    '/////////////////////////////////////////////////////////////////////
    ' DB Connection Open & LastQueryTime update ( AutoOpen Check Chore ) 
    Private Function OpenDbCore(ByVal _isAutoOpen As Boolean, ByVal _isSilent As Boolean) As Boolean
        ' LastQueryTime is updated before the attempt, so it moves even when the open fails.
        LastQueryTime = DateTime.Now

        Try
            DBConn.Open()
        Catch ex As Exception
            If _isSilent = False Then
                MessageBox.Show(ex.Message, "DB Connect Error")
            End If

            Return False
        End Try

        ' The previous id is kept so that handlers can tell a reconnect (old id differs from new
        ' id) from the first open.
        PreConnectionID = LastConnectionID
        LastConnectionID = GetConnectionID()

        If IsDBOpened Then
            ' if e.Cancel == true Then Not valid connection.
            Dim e As New DbOpendEventArgs()
            e.OldConnectionID = PreConnectionID
            e.NewConnectionID = LastConnectionID

            RaiseEvent DbOpend(Me, e)

            ' A handler that sets Cancel rejects the connection; it is closed with its pool
            ' cleared, and the open reports False.
            If e.Cancel = True Then
                CloseDB(True)
                Return False
            End If
        End If

        Return True
    End Function


End Class
