' Takes a snapshot of one file's full path, name, times, length and MD5 digest when constructed,
' and passes them to a CMD_File writer on Save. The digest is computed in the constructor, so
' building an instance reads the whole file.
Imports System.IO
Imports System.Security.Cryptography

'Один файл на диске
Friend Class A_FileInfo
    ''' <summary>
    ''' Dir receives FileInfo.FullName, so it holds the full path including the file name, not just
    ''' the folder.
    ''' </summary>
    Dim Dir As String, FileName As String, CreationTime, LastWriteTime As Date, Length As Long
    Dim Hash() As Byte

    'Получить реквизиты файла
    Public Sub New(ByVal F As FileInfo)
        Dir = F.FullName : FileName = F.Name
        CreationTime = F.CreationTime : LastWriteTime = F.LastWriteTime : Length = F.Length
        Hash = GetHash(F.FullName)
    End Sub

    'ЗАписать в базу
    Public Function Save(ByVal CMD As CMD_File) As Boolean
        Return CMD.Write(Dir, FileName, CreationTime, LastWriteTime, Length, Hash)
    End Function

    'Получить  байтовый массив, описывающий контрольную сумму  файла.
    Public Function GetHash(ByVal FileName As String) As Byte()
        Try
            Using M5 As MD5 = MD5.Create
                ' FileShare.Read lets the file be hashed while other processes hold it open for
                ' reading only.
                Using D As New System.IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Return M5.ComputeHash(D)
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, such as a locked or access-denied file, returns 16 zero bytes, the same
            ' length as an MD5 digest, so the file is still saved instead of being skipped.
            Dim B(15) As Byte : Return B
        End Try
    End Function
End Class
