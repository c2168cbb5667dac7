' Captures a directory's full path and its creation and last-write times at construction, then
' passes them to a CMD_Dir writer on Save.
Imports System.IO

'Одна директория на диске
Friend Class A_DirInfo
    Dim Dir As String, CreationTime As Date, LastWriteTime As Date
    Public Sub New(ByVal D As DirectoryInfo)
        Dir = D.FullName
        CreationTime = D.CreationTime : LastWriteTime = D.LastWriteTime
    End Sub

    Public Function Save(ByVal CMD As CMD_Dir) As Boolean
        Return CMD.Write(Dir, CreationTime, LastWriteTime)
    End Function
End Class
