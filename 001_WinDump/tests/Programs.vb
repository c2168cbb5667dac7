Imports System.IO

''' <summary>Runs the built programs under mono from the shared bin folder, as a user does.</summary>
Module Programs
    Public ReadOnly Root As String = FindRoot()
    Public ReadOnly Bin As String = Path.Combine(Root, "bin")

    Private Function FindRoot() As String
        Dim Dir As String = AppContext.BaseDirectory
        While Not Directory.Exists(Path.Combine(Dir, "001_WinDump"))
            Dir = Path.GetDirectoryName(Dir)
        End While
        Return Dir
    End Function

    ''' <summary>A new empty folder for Mono's HKLM registry, a database or files to scan.</summary>
    Public Function TempFolder() As String
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "windump-" & Path.GetRandomFileName())
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    ''' <summary>Runs the program with the given standard input (and WMI_DATA, where given) and returns what it printed.</summary>
    Public Function Run(Registry As String, Input As String, WmiData As String, Exe As String, ParamArray Args() As String) As String
        Return Run(StartInfo(Registry, WmiData, Exe, Args), Input)
    End Function

    Public Function StartInfo(Registry As String, WmiData As String, Exe As String, ParamArray Args() As String) As ProcessStartInfo
        Dim Info As New ProcessStartInfo("mono") With {.WorkingDirectory = Bin, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Info.ArgumentList.Add(Exe)
        For Each Arg As String In Args
            Info.ArgumentList.Add(Arg)
        Next
        Info.Environment("MONO_REGISTRY_PATH") = Registry
        If WmiData IsNot Nothing Then Info.Environment("WMI_DATA") = WmiData
        Return Info
    End Function

    Public Function Run(Info As ProcessStartInfo, Input As String) As String
        Using P As Process = Process.Start(Info)
            P.StandardInput.Write(Input)
            P.StandardInput.Close()
            Dim Errors = P.StandardError.ReadToEndAsync()
            Dim Output As String = P.StandardOutput.ReadToEnd()
            P.WaitForExit()
            Return Output & Errors.Result
        End Using
    End Function
End Module
