Imports Xunit

Public Class HelpTests
    <Fact>
    Public Sub HelpListsTheSevenPhases()
        ' With an empty registry folder and /?, the help text must still list phases one through
        ' seven.
        Dim Output As String = Run(TempFolder(), "", Nothing, "WinDump.exe", "/?")
        Assert.Contains("1.Запоминает состояние GAC.", Output)
        Assert.Contains("7.Запоминает контрольные суммы файлов", Output)
    End Sub

    <Fact>
    Public Sub WithoutConnectionStringAsksForWinDumpSet()
        ' The registry folder is empty, so the program must stop before the first scan phase
        ' heading.
        Dim Output As String = Run(TempFolder(), "", Nothing, "WinDump.exe")
        Assert.Contains("Предварительно следует вызвать программу WinDumpSet.exe", Output)
        Assert.DoesNotContain("1.СКАНИРОВАНИЕ GAC", Output)
    End Sub
End Class
