'Одна сборка из GAC
Friend Class A_OneAssemblyInfo
    Dim Name As String, Version As String, FullName As String
    ''' <summary>
    ''' The entry comes from Fusion.ReadCache as an Object; its members are read late-bound.
    ''' </summary>
    Public Sub New(ByVal Item As Object)
        Name = Item.Name : Version = Item.Version.ToString : FullName = Item.FullName
    End Sub

    Public Function Save(ByVal CMD As CMD_GAC) As Boolean
        Return CMD.Write(Name, Version, FullName)
    End Function
End Class
