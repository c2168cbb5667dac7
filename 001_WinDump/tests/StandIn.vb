Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml.Linq
Imports Microsoft.Data.Sqlite

''' <summary>The SQL Server stand-in from stubs/, on a free port with a database folder of its own.</summary>
Public NotInheritable Class StandIn
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own database folder, where the server keeps ScanDisk.db.
    ''' </summary>
    Public ReadOnly Folder As String = TempFolder()
    ''' <summary>
    ''' Binding port 0 lets the system choose a free port, which is released for the server to take.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly Server As Process

    Public Sub New()
        Dim Info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True, .UseShellExecute = False}
        Info.ArgumentList.Add(Path.Combine(Bin, "SqlServer", "SqlServer.dll"))
        Info.ArgumentList.Add(Port.ToString())
        Info.ArgumentList.Add(Folder)
        Server = Process.Start(Info)
        ' Waits for the server's first output line, so nothing connects before it listens.
        Server.StandardOutput.ReadLine() ' listening
    End Sub

    Private Shared Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    Public ReadOnly Property ConnectionString As String
        Get
            ' Connect Timeout=2 makes a run against a stopped server fail within seconds.
            Return $"Data Source=127.0.0.1,{Port};Initial Catalog=ScanDisk;User ID=sa;Password=secret;Connect Timeout=2"
        End Get
    End Property

    ''' <summary>The rows of a query on the database ScanDisk, each as its columns' values.</summary>
    Public Function Query(Sql As String) As List(Of Object())
        Dim Rows As New List(Of Object())
        ' Pooling is off, so the file is closed after each query and Dispose can delete the
        ' folder.
        Using Db As New SqliteConnection($"Data Source={Path.Combine(Folder, "ScanDisk.db")};Pooling=False")
            Db.Open()
            Using Command As SqliteCommand = Db.CreateCommand()
                Command.CommandText = Sql
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    While Reader.Read()
                        ' VB array bounds are inclusive, hence FieldCount minus one.
                        Dim Row(Reader.FieldCount - 1) As Object
                        Reader.GetValues(Row)
                        Rows.Add(Row)
                    End While
                End Using
            End Using
        End Using
        Return Rows
    End Function

    ''' <summary>One value under HKLM\SOFTWARE\ZENLAVEL in Mono's registry folder.</summary>
    Public Shared Function RegistryValue(Registry As String, Name As String) As String
        ' Mono keeps each registry key as a values.xml file under lowercase folder names.
        Dim File As String = Path.Combine(Registry, "LocalMachine", "software", "zenlavel", "values.xml")
        ' Single throws unless exactly one value carries that name.
        Return XDocument.Load(File).Root.Elements("value").Single(Function(V) V.Attribute("name").Value = Name).Value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed and awaited before the folder is deleted, so its database file is
        ' no longer held.
        Server.Kill()
        Server.WaitForExit()
        Server.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
