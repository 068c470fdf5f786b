Imports System
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.Common


''' <summary>
''' Abstract base for one database connection: subclasses supply the provider-specific SQL, schema
''' and parameter work through the MustOverride members, while the connection and database kind live
''' in protected fields that DataBaseKind and DBConn expose read-only.
''' </summary>
Public MustInherit Class mjDBBase

    ''' <summary>
    ''' Each member has an explicit integer value, and None = 0 is the value m_eDbKind holds until a
    ''' subclass sets it.
    ''' </summary>
    Public Enum enmDbTypes
        None = 0
        SQLite = 1
        MDB = 2
        SDF = 3
        MySQL = 4
        MSSql = 5
        Oracle = 6
    End Enum

    ''' <summary>
    ''' These codes are not contiguous (1, 3, 4, 9), so code should use the member names rather than
    ''' loop over a numeric range.
    ''' </summary>
    Public Enum enmFieldType
        DB_INTEGER = 1
        DB_DOUBLE = 3
        DB_VARCHAR = 4
        DB_BLOB = 9
    End Enum

    ''' <summary>
    ''' Inheriting CancelEventArgs gives DbOpend handlers a Cancel flag, alongside the previous and
    ''' new connection IDs.
    ''' </summary>
    Public Class DbOpendEventArgs
        Inherits System.ComponentModel.CancelEventArgs

        Public OldConnectionID As Integer
        Public NewConnectionID As Integer
    End Class


    ''' <summary>
    ''' This stays Nothing until a subclass assigns it; the BLOB helpers call CreateCommand on it
    ''' directly, so a connection must be set before they run.
    ''' </summary>
    Protected m_Conn As DbConnection = Nothing
    Protected m_eDbKind As enmDbTypes = enmDbTypes.None
    Public LastQueryTime As DateTime

    Public Event DbOpend(ByVal sender As Object, e As DbOpendEventArgs)
    Public PreConnectionID As Integer
    Protected LastConnectionID As Integer

    Public ReadOnly Property DataBaseKind() As enmDbTypes
        Get
            Return m_eDbKind
        End Get
    End Property

    Public ReadOnly Property DBConn() As DbConnection
        Get
            Return m_Conn
        End Get
    End Property

    Public MustOverride Function DBOpen(ByVal connectionString As String) As Boolean
    Public MustOverride Sub DBClose(Optional ByVal bClearPool As Boolean = True)
    Public MustOverride Function GetSQL_Limit(ByVal sSQL As String, ByVal nLimit As Integer) As String
    ''' <summary>
    ''' ImageToBlob calls this to build its binary parameter and then sets DbType on the result, so
    ''' implementations must return a usable parameter object.
    ''' </summary>
    Public MustOverride Function CreateDbParameter(ByVal name As String, ByVal value As Object) As DbParameter
    Public MustOverride Function CreateDataAdapter(ByVal sSQL As String) As DbDataAdapter
    Protected MustOverride Function GetInsertidSQL() As String
    ''' <summary>
    ''' When omitted, nSize defaults to 0, defVal to Nothing and SQL_Update to an empty string.
    ''' </summary>
    Public MustOverride Function AddColumn(ByVal TBLname As String, ByVal FieldName As String, ByVal DType As enmFieldType,
                                           Optional ByVal nSize As Long = 0,
                                           Optional ByVal defVal As Object = Nothing,
                                           Optional ByVal SQL_Update As String = "") As Boolean
    Public MustOverride Function GetSchema_Tables() As DataTable
    Public MustOverride Function GetSchema_Fields(ByVal sTableName As String) As DataTable
    Public MustOverride Function GetSchema_Indexes(ByVal sTableName As String) As DataTable
    Public MustOverride Function CnvSQLData(ByVal sData As String) As String
    Public MustOverride Function DbPing() As Boolean
    Public MustOverride Function GetConnectionID() As Integer
    Public MustOverride Sub DbClearPool()
    ''' <summary>
    ''' The WHERE filter is optional and defaults to an empty string; the result is returned as a
    ''' String.
    ''' </summary>
    Public MustOverride Function GetNextCodeNum(ByVal sTBL As String, ByVal sField As String, ByVal iCodeLen As Integer,
                                                Optional ByVal sWHERE As String = "") As String

    End Class
