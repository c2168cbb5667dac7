Imports System.IO
Imports System.Security.Cryptography
Imports Xunit

''' <summary>
''' Each test starts its own StandIn server and registry folder, configures WinDump through
''' WinDumpSet, then reads the rows straight from the SQLite database file.
''' </summary>
Public Class ScanTests
    ' One instance of each WMI class, as `wmic path X get /format:list` writes it; empty values are null.
    Private Shared ReadOnly Wmi As New Dictionary(Of String, String) From {
        {"Win32_SoftwareFeature", "Accesses=0|Attributes=1|Caption=Office|IdentifyingNumber={90120000-0011-0000-0000-0000000FF1CE}|InstallDate=|InstallState=3|Name=ProductFiles|Status=|Vendor=Microsoft"},
        {"Win32_ClassicCOMClassSetting", "AppID=|Caption=Shell Link|ComponentId={00021401-0000-0000-C000-000000000046}|Control=FALSE|Insertable=TRUE"},
        {"Win32_QuickFixEngineering", "CSName=HOST|HotFixID=KB2758857|InstallDate=20130109030000.000000+180|InstalledOn=1/9/2013"},
        {"Win32_SystemDriver", "AcceptStop=TRUE|Name=AFD|ExitCode=0|InstallDate=|Started=TRUE|State=Running|TagId=1"},
        {"Win32_Service", "Caption=Windows Audio|CheckPoint=0|InstallDate=20200301120000.000000-000|Name=AudioSrv|ProcessId=1234|Started=TRUE|State=Running"}}

    ''' <summary>
    ''' Writes one file per WMI class into a new folder, turning each pipe into CRLF and wrapping
    ''' the block in blank lines like wmic list output. The folder reaches the program through
    ''' WMI_DATA.
    ''' </summary>
    Private Shared Function MakeWmiData() As String
        Dim Folder As String = TempFolder()
        For Each Item In Wmi
            File.WriteAllText(Path.Combine(Folder, Item.Key & ".txt"), vbCrLf & vbCrLf & Item.Value.Replace("|", vbCrLf) & vbCrLf & vbCrLf)
        Next
        Return Folder
    End Function

    <Fact>
    Public Sub ScanRecordsEveryPhaseAndLinksTheNextRunToThePrevious()
        Using Server As New StandIn()
            Dim Registry As String = TempFolder(), WmiData As String = MakeWmiData(), Scan As String = TempFolder()
            Directory.CreateDirectory(Path.Combine(Scan, "sub"))
            File.WriteAllText(Path.Combine(Scan, "sub", "a.txt"), "hello")
            ' WinDumpSet receives the connection string as an argument and an N line on standard
            ' input, and keeps its settings in this registry folder for WinDump to read.
            Run(Registry, "N" & vbLf, Nothing, "WinDumpSet.exe", Server.ConnectionString)

            Dim Output As String = Run(Registry, "", WmiData, "WinDump.exe", Scan)

            Assert.Contains("Завершено.", Output)
            Assert.DoesNotContain("Не удалось", Output)
            Assert.Equal({"4.0.0.0", "System.Data, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"},
                         Server.Query("select Version, FullName from MyGAC where Name = 'System.Data' and Num = 1").Single())
            ' The empty Status arrives as one space, and the empty InstallDate becomes the
            ' unset-date value.
            Assert.Equal({" ", "1900-01-01 00:00:00.000", "ProductFiles"}, Server.Query("select Status, InstallDate, Name from MySoft where Num = 1").Single())
            ' SQLite returns integers as Long, so FALSE and TRUE are compared as 0L and 1L.
            Assert.Equal({"Shell Link", 0L, 1L}, Server.Query("select Caption, Control, Insertable from MyCOM where Num = 1").Single())
            ' The WMI time 03:00 at offset +180 minutes is 00:00 UTC, which Local turns into the
            ' machine's local time. ToLast here is 0, not NULL.
            Assert.Equal({"KB2758857", Local(2013, 1, 9, 0), 0L}, Server.Query("select HotFixID, InstallDate, ToLast from MyHotfix where Num = 1").Single())
            Assert.Equal({"AFD", 1L, "1900-01-01 00:00:00.000"}, Server.Query("select Name, Started, InstallDate from MyDRV where Num = 1").Single())
            Assert.Equal({"AudioSrv", 1234L, Local(2020, 3, 1, 12)}, Server.Query("select Name, ProcessId, InstallDate from MyServ where Num = 1").Single())
            Dim Files = Server.Query("select Dir, FileName, MD5 from MyFile where Num = 1 order by i")
            Assert.Equal(2, Files.Count)
            ' Only the sub folder and its file are recorded. The folder row has NULL FileName and
            ' MD5.
            Assert.Equal({Path.Combine(Scan, "sub"), DBNull.Value, DBNull.Value}, Files(0))
            ' For a file, Dir holds the file's full path and MD5 is the hash of its bytes.
            Assert.Equal({Path.Combine(Scan, "sub", "a.txt"), "a.txt", MD5.HashData(Text.Encoding.UTF8.GetBytes("hello"))}, Files(1))

            Run(Registry, "", WmiData, "WinDump.exe", Scan)

            ' The registry counter now reads 2, one per run.
            Assert.Equal("2", StandIn.RegistryValue(Registry, "WinDump"))
            For Each Table In {"MyGAC FullName", "MySoft IdentifyingNumber", "MyCOM ComponentId", "MyDRV Name", "MyServ Name", "MyFile Dir"}
                Dim T() As String = Table.Split(" "c)
                Dim Second As Long = Server.Query($"select count(*) from {T(0)} where Num = 2").Single()(0)
                Assert.NotEqual(0L, Second)
                ' Every second-run row must point through ToLast to a first-run row with the same
                ' key.
                Assert.Equal(Second, Server.Query($"select count(*) from {T(0)} b join {T(0)} a on a.i = b.ToLast and a.Num = 1 and a.{T(1)} = b.{T(1)} where b.Num = 2").Single()(0))
                ' No first-run row has a predecessor, since each table started empty.
                Assert.Empty(Server.Query($"select i from {T(0)} where Num = 1 and ToLast is not null"))
            Next
            ' MyHotfix is checked apart, because its ToLast stays 0 instead of linking.
            Assert.Equal({2L, 0L}, Server.Query("select Num, ToLast from MyHotfix where Num = 2").Single())
        End Using
    End Sub

    ' WMI gives a date as text with its offset from UTC; WinDump stores it in local time.
    Private Shared Function Local(Year As Integer, Month As Integer, Day As Integer, Hour As Integer) As String
        ' Builds the expected text in the stored datetime format. For example, 12:00 UTC appears
        ' as 15:00 on a machine at UTC+3.
        Return New DateTime(Year, Month, Day, Hour, 0, 0, DateTimeKind.Utc).ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss.fff")
    End Function

    <Fact>
    Public Sub UnsetDatesAreStoredAs1900UnderAnyCulture()
        Using Server As New StandIn()
            Dim Registry As String = TempFolder(), Scan As String = "/dev/shm/windump-" & Path.GetRandomFileName()
            ' tmpfs keeps a file time in the year 1, which the file systems on disk do not.
            Directory.CreateDirectory(Scan)
            File.WriteAllText(Path.Combine(Scan, "a.txt"), "hello")
            ' A UTC write time of Date.MinValue is the unset value that WinDump must replace.
            File.SetLastWriteTimeUtc(Path.Combine(Scan, "a.txt"), Date.MinValue)
            Run(Registry, "N" & vbLf, Nothing, "WinDumpSet.exe", Server.ConnectionString)
            Dim Info As ProcessStartInfo = StartInfo(Registry, MakeWmiData(), "WinDump.exe", Scan)
            ' The Thai culture counts years from the Buddhist era; in UTC the file's times are Date.MinValue.
            Info.Environment("LC_ALL") = "th_TH.UTF-8" : Info.Environment("TZ") = "UTC"

            Run(Info, "")
            Directory.Delete(Scan, True)

            Dim Unset As String = "1900-01-01 00:00:00.000"
            Assert.Equal({Unset, Unset, Unset, Unset}, Server.Query("select s.InstallDate, d.InstallDate, f.CreationTime, f.LastWriteTime from MySoft s, MyDRV d, MyFile f").Single())
            ' The Date column must still carry the Gregorian year.
            Assert.StartsWith(Date.UtcNow.Year & "-", Server.Query("select Date from MyGAC").First()(0))
        End Using
    End Sub

    <Fact>
    Public Sub ServerThatDoesNotAnswerStopsTheRunAfterTheCounterIsRaised()
        Dim Registry As String = TempFolder()
        Using Server As New StandIn()
            ' Disposing the server right after WinDumpSet leaves a stored connection string that
            ' nothing answers.
            Run(Registry, "N" & vbLf, Nothing, "WinDumpSet.exe", Server.ConnectionString)
        End Using

        Dim Output As String = Run(Registry, "", Nothing, "WinDump.exe", TempFolder())

        Assert.Contains("Не удалось войти в SQL-сервер: ", Output)
        Assert.DoesNotContain("1.СКАНИРОВАНИЕ GAC", Output)
        ' The counter is already 1, so it is raised before the server is reached.
        Assert.Equal("1", StandIn.RegistryValue(Registry, "WinDump"))
    End Sub
End Class
