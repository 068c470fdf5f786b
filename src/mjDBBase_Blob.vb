Imports System
Imports System.Drawing
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.Common

Partial Public MustInherit Class mjDBBase


#Region "BLOB Handle"

    Public Function BlobUpdate(ByVal tblName As String, ByVal fieldName As String, ByVal sWHERE As String, ByVal img As Image) As Boolean
        Return privBlobUpdate(tblName, fieldName, sWHERE, ImageToBlob("@image", img))

    End Function

    ''' <summary>
    ''' Checks run before the file is read, and a failure shows a message box and returns False
    ''' without touching the database; with the default limit of 1048576 bytes, a 2,000,000-byte
    ''' file is rejected and the message shows GetFileSizeHuman(1048576) = "1 MB".
    ''' </summary>
    Public Function BlobUpdate(ByVal tblName As String, ByVal fieldName As String, ByVal sWHERE As String,
                               ByVal filePath As String, Optional ByVal limitFileSize As Long = 1048576) As Boolean
        If IO.File.Exists(filePath) = False Then
            MessageBox.Show("파일을 찾을 수 없습니다." + vbNewLine + filePath, "SQL ImageUpdate Error")
            Return False
        End If

        Dim fi As New FileInfo(filePath)

        If fi.Length > limitFileSize OrElse fi.Length < 0 Then
            MessageBox.Show("파일 용량이 너무 큽니다." + vbNewLine + GetFileSizeHuman(limitFileSize) + " 이하만 가능합니다.", "SQL ImageUpdate Error")
            Return False
        End If

        Return privBlobUpdate(tblName, fieldName, sWHERE, ImageToBlob("@image", filePath))
    End Function

    ''' <summary>
    ''' The table, field and WHERE text are joined directly into the UPDATE string, and only the
    ''' BLOB value is sent as a parameter, so callers must pass a complete SQL condition in sWHERE.
    ''' </summary>
    Private Function privBlobUpdate(ByVal tblName As String, ByVal fieldName As String, ByVal sWHERE As String, ByVal parm As DbParameter) As Boolean
        Dim cmd As DbCommand = m_Conn.CreateCommand()
        cmd.CommandText = "UPDATE " + tblName + " SET " + fieldName + " = @image WHERE " + sWHERE
        cmd.Parameters.Add(parm)

        Try
            ' Returns True only when at least one row changed; if no row matches, it returns False
            ' without any message.
            If cmd.ExecuteNonQuery() > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Errors are shown to the user and turned into False; nothing is rethrown to the
            ' caller.
            MessageBox.Show(ex.Message + vbNewLine + tblName + "." + fieldName + ":" + sWHERE, "SQL ImageUpdate Error")
            Return False
        Finally
            ' Finally runs on every path, including the Returns inside Try, so the command is
            ' always disposed.
            cmd.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Picks the largest unit that gives a value of at least 1, and "##.##" drops trailing zeros:
    ''' 1048576 gives "1 MB" and 1536 gives "1.5 KB".
    ''' </summary>
    Private Function GetFileSizeHuman(ByVal nbytes As Long) As String
        Dim retStr As String = "0 Bytes"

        If nbytes >= 1073741824 Then ' GigaByte
            retStr = String.Format("{0:##.##}", nbytes / 1073741824) + " GB"
        ElseIf nbytes >= 1048576 Then ' MegaByte
            retStr = String.Format("{0:##.##}", nbytes / 1048576) + " MB"
        ElseIf nbytes >= 1024 Then ' KiloByte
            retStr = String.Format("{0:##.##}", nbytes / 1024) + " KB"
        Else
            retStr = nbytes.ToString + " Bytes"
        End If

        Return retStr
    End Function

    ' Specified path
    Private Function ImageToBlob(ByVal id As String, ByVal filePath As String) As DbParameter
        ' The whole file is read into one array; CInt requires the length to fit in an Integer,
        ' which the size check in BlobUpdate keeps true under its default limit.
        Dim fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
        Dim br As New BinaryReader(fs)
        Dim imageBytes As Byte() = br.ReadBytes(CInt(fs.Length))
        br.Close()
        fs.Close()
        Dim parm As DbParameter = CreateDbParameter(id, imageBytes)
        parm.DbType = DbType.Binary
        Return parm
    End Function

    ' From Image Object in memory
    Private Function ImageToBlob(ByVal id As String, ByVal img As Image) As DbParameter
        Dim ms As New MemoryStream()
        ' Saving to the MemoryStream as JPEG makes the stored bytes JPEG regardless of the Image's
        ' source format.
        img.Save(ms, ImageFormat.Jpeg)
        Dim image As Byte() = ms.ToArray()
        Dim parm As DbParameter = CreateDbParameter(id, image)
        parm.DbType = DbType.Binary
        Return parm
    End Function

#End Region

End Class
