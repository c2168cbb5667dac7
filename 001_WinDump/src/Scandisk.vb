' Records a snapshot of a Windows machine into SQL Server in seven phases: GAC assemblies,
' software features, COM classes, hotfixes, drivers, services, then the files and directories on
' disks. Main first calls CN_Exists, which reads the connection string and a run counter from the
' registry, opens the shared connection and builds eight CMD_ writers, and every phase depends on
' those module fields. Each phase wraps every item it finds in an A_ object and calls Save with
' the matching writer; a False result stops that phase's loop. The disk phase runs through ScanAll
' or ScanDir, which recurses depth-first.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Collections
Imports System.ComponentModel
Imports System.Management
Imports System.Reflection
Imports System.Data.SqlClient

Module Scandisk
    Dim StartTime As Date
    ''' <summary>
    ''' Starts with an empty connection string. CN_Exists fills it from the registry and opens it,
    ''' all writers share it, and Main closes it at the end.
    ''' </summary>
    Dim CN As New SqlConnection("")
    ''' <summary>
    ''' These stay Nothing until CN_Exists succeeds, so no phase may run before it returns True.
    ''' </summary>
    Dim CMD_File As CMD_File, CMD_Dir As CMD_Dir, CMD_COM As CMD_COM, CMD_DRV As CMD_DRV
    Dim CMD_GAC As CMD_GAC, CMD_Serv As CMD_Serv, CMD_Hot As CMD_Hotfix, CMD_Soft As CMD_Soft
<STAThread()> _
<Description("Сканер состояния Windows (С) ZENLAVEL.")> _
    Public Sub Main()
        Dim obj As Object, i As Integer

        Console.WriteLine("Сканер состояния Windows (С) ZENLAVEL.")
        Console.WriteLine()

        StartTime = Now()

        '1. Управление сканированием дисков и реестраколлекцией
        Dim Args As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        Args = My.Application.CommandLineArgs
        ' Contains compares whole arguments exactly and case-sensitively, which is why both /H and
        ' /h are listed. The help path waits for Enter and exits without touching the registry or
        ' the database.
        If Args.Contains("/?") Or Args.Contains("/Help") Or Args.Contains("/H") Or Args.Contains("/h") Then
            Console.WriteLine("Фазы работы:")
            Console.WriteLine("1.Запоминает состояние GAC.")
            Console.WriteLine("2.Запоминает инсталлированные программные пакеты.")
            Console.WriteLine("3.Запоминает зарегистрированные COM-обьекты.")
            Console.WriteLine("4.Запоминает инсталлированные хотфиксы.")
            Console.WriteLine("5.Запоминает инсталлированные драйвера.")
            Console.WriteLine("6.Запоминает инсталлированные службы.")
            Console.WriteLine("7.Запоминает контрольные суммы файлов на всех (или только заданных) дисках.")
            Console.WriteLine()
            Console.WriteLine("Примечания. Эта программа только заполняет базу, но не строит отчетов.")
            Console.WriteLine("Для того, чтобы подсчет контрольной суммы файлов был доступен для максимального количества файлов, запускайте программу с правами администратора.")
            Console.ReadLine() : Exit Sub
        ElseIf Not CN_Exists() Then
            Exit Sub
        End If


        Console.WriteLine("1.СКАНИРОВАНИЕ GAC *********************************************")
        ' Calls the static ReadCache method of the Fusion type through reflection, passing Arr and
        ' 2UI as its arguments; the loop below reads whatever entries the call placed in Arr.
        Dim Asm As [Assembly] = [Assembly].LoadFrom("mscorcfg.dll")
        Dim tp As Type = Asm.GetType("Microsoft.CLRAdmin.Fusion")
        Dim Arr As New ArrayList
        obj = New Object() {Arr, 2UI}
        tp.InvokeMember("ReadCache", BindingFlags.DeclaredOnly Or _
                    BindingFlags.Public Or BindingFlags.NonPublic Or _
                    BindingFlags.Static Or BindingFlags.InvokeMethod, Nothing, Nothing, obj)
        ' A False from Save ends only this phase, and the later phases still run.
        For Each item As Object In Arr
            Dim F As New A_OneAssemblyInfo(item)
            If Not F.Save(CMD_GAC) Then Exit For
            F = Nothing
        Next
        obj = Nothing : Arr = Nothing : tp = Nothing : Asm = Nothing


        Console.WriteLine("2.СКАНИРОВАНИЕ ПРОГРАММ ****************************************")
        Dim SF2 As New SelectQuery("select * from Win32_SoftwareFeature")
        Dim searcher2 As New ManagementObjectSearcher(SF2)
        If searcher2 Is Nothing Then Console.WriteLine("Не удалось инициализировать WMI класс Win32_SoftwareFeature.")
        ' Get() runs the WQL query, and each returned row is wrapped and saved in turn. The next
        ' four phases repeat this pattern with other WMI classes and writers.
        For Each entry As ManagementObject In searcher2.Get()
            Dim A1 As New A_Win32_SoftwareFeature(entry)
            If Not A1.Save(CMD_Soft) Then Exit For
            A1 = Nothing
        Next entry
        SF2 = Nothing : searcher2 = Nothing


        Console.WriteLine("3.СКАНИРОВАНИЕ COM-обьектов ************************************")
        Dim SF3 As New SelectQuery("select * from Win32_ClassicCOMClassSetting")
        Dim searcher3 As New ManagementObjectSearcher(SF3)
        If searcher3 Is Nothing Then Console.WriteLine("Не удалось инициализировать WMI класс Win32_ClassicCOMClassSetting.")
        For Each entry As ManagementObject In searcher3.Get()
            Dim A1 As New A_Win32_ClassicCOMClassSetting(entry)
            If Not A1.Save(CMD_COM) Then Exit For
            A1 = Nothing
        Next entry
        SF3 = Nothing : searcher3 = Nothing


        Console.WriteLine("4.СКАНИРОВАНИЕ ХОТФИКСОВ ***************************************")
        Dim SF4 As New SelectQuery("select * from Win32_QuickFixEngineering")
        Dim searcher4 As New ManagementObjectSearcher(SF4)
        If searcher4 Is Nothing Then Console.WriteLine("Не удалось инициализировать WMI класс Win32_QuickFixEngineering.") : Console.ReadLine()
        For Each entry As ManagementObject In searcher4.Get()
            Dim A1 As New A_Win32_QuickFixEngineering(entry)
            If Not A1.Save(CMD_Hot) Then Exit For
            A1 = Nothing
        Next entry
        SF4 = Nothing : searcher4 = Nothing


        Console.WriteLine("5.СКАНИРОВАНИЕ ДРАЙВЕРОВ ***************************************")
        Dim SF5 As New SelectQuery("select * from Win32_SystemDriver")
        Dim searcher5 As New ManagementObjectSearcher(SF5)
        If searcher5 Is Nothing Then Console.WriteLine("Не удалось инициализировать WMI класс Win32_SystemDriver.") : Console.ReadLine()
        For Each entry As ManagementObject In searcher5.Get()
            Dim A1 As New A_Win32_SystemDriver(entry)
            If Not A1.Save(CMD_DRV) Then Exit For
            A1 = Nothing
        Next entry
        SF5 = Nothing : searcher5 = Nothing


        Console.WriteLine("6.СКАНИРОВАНИЕ СЛУЖБ *******************************************")
        Dim SF6 As New SelectQuery("select * from Win32_Service")
        Dim searcher6 As New ManagementObjectSearcher(SF6)
        If searcher6 Is Nothing Then Console.WriteLine("Не удалось инициализировать WMI класс Win32_Service.") : Console.ReadLine()
        For Each entry As ManagementObject In searcher6.Get()
            Dim A1 As New A_Win32_Service(entry)
            If Not A1.Save(CMD_Serv) Then Exit For
            A1 = Nothing
        Next entry
        SF6 = Nothing : searcher6 = Nothing


        Console.WriteLine("7.СКАНИРОВАНИЕ ДИСКОВ ******************************************")
        'Сканировать заданные диски (если не задано, то все)
        If Args.Count > 0 Then
            Dim Start As String
            For i = 0 To Args.Count - 1
                Start = Args(i).Replace("\", "").Replace(":", ":\")
                ' The first failed save ends the disk phase for all remaining arguments.
                If Not ScanDir(Start) Then Exit For
            Next
        Else
            ScanAll()
        End If



        CN.Close()
        Console.WriteLine("Завершено. Время работы " + (Now() - StartTime).ToString)
        Console.ReadLine()
    End Sub

    'Проверяет существованеи ветки 
    'Вызывающая программа должна создать в ветке ..\ZENLAVEL значение WinDump.
    Public Function CN_Exists() As Boolean
        Dim Reg, Key As Microsoft.Win32.RegistryKey, Num As Integer
        Try
            ' ZENLAVEL is opened writable because the run counter is written back to it. A missing
            ' key gives Nothing rather than an exception and is handled below.
            Reg = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE", False)
            Key = Reg.OpenSubKey("ZENLAVEL", True)
        Catch ex As Exception
            Console.WriteLine("Нет доступа к реестру: " + ex.Message)
            Console.ReadLine() : Return False
        End Try

        ' WinDump_CN holds the SQL connection string; without it, nothing can be stored.
        If Key Is Nothing OrElse Key.GetValue("WinDump_CN") Is Nothing Then
            Console.WriteLine("Не задан ConnectionString к базе. Предварительно следует вызвать программу WinDumpSet.exe, которой параметром задать строку подключения к SQL-серверу.")
            Console.ReadLine() : Return False
        Else
            CN.ConnectionString = Key.GetValue("WinDump_CN").ToString
        End If

        ' A missing WinDump value converts to 0, so the first run stores 1; a stored 5 becomes 6.
        ' The counter is raised before the connection is tried, so a failed login still uses up a
        ' number.
        Key.SetValue("WinDump", CInt(Key.GetValue("WinDump")) + 1) 'Считать номер сканирования.
        ' Num is the run number given to every CMD_ object, so all rows of one run share it.
        Num = CInt(Key.GetValue("WinDump")) : Key.Close() : Reg.Close()

        ' Open must succeed before the writers are built, since they all receive this connection.
        Try : CN.Open() : Catch ex As Exception
            Console.WriteLine("Не удалось войти в SQL-сервер: " + ex.Message)
            Console.ReadLine() : Return False
        End Try

        Try
            ' An exception from any writer constructor aborts the run, even if some writers were
            ' already created.
            CMD_File = New CMD_File(CN, Num) : CMD_Dir = New CMD_Dir(CN, Num)
            CMD_COM = New CMD_COM(CN, Num) : CMD_DRV = New CMD_DRV(CN, Num)
            CMD_GAC = New CMD_GAC(CN, Num) : CMD_Serv = New CMD_Serv(CN, Num)
            CMD_Hot = New CMD_Hotfix(CN, Num) : CMD_Soft = New CMD_Soft(CN, Num)
        Catch ex As Exception
            Console.WriteLine("Не удалось инициализировать ADO.NET: " + ex.Message)
            Console.ReadLine() : Return False
        End Try

        Return True
    End Function

    'Сканирует все диски
    Public Function ScanAll() As Boolean
        ' Only drives whose type name is "Fixed" are scanned, so removable, network and optical
        ' drives are skipped.
        For Each S As IO.DriveInfo In My.Computer.FileSystem.Drives
            If S.DriveType.ToString = "Fixed" Then
                Console.WriteLine(S.RootDirectory)
                ' One failed save stops scanning of all later drives.
                If Not ScanDir(S.RootDirectory.ToString) Then Return False 'Сканировать один диск
            End If
        Next
        Return True
    End Function

    'Сканирует конкретный диск
    Public Function ScanDir(ByVal StartDir As String) As Boolean
        ' Files of the current directory are saved first. Then each subdirectory is saved and
        ' immediately recursed into, giving a depth-first walk. A False from any level propagates
        ' up through every caller and ends the whole disk scan.
        Dim Dir As System.IO.DirectoryInfo = New DirectoryInfo(StartDir)
        Try
            'Собрать информацию о файлах на текущей директории
            For Each F As IO.FileInfo In Dir.GetFiles
                Dim AF As New A_FileInfo(F)
                If Not AF.Save(CMD_File) Then Return False
                AF = Nothing
            Next

            'Собрать информацию о поддиректориях
            For Each D As IO.DirectoryInfo In Dir.GetDirectories
                Dim AD As New A_DirInfo(D)
                If Not AD.Save(CMD_Dir) Then Return False
                AD = Nothing
                ' Each recursive call has its own Try, so an unreadable subdirectory is skipped
                ' there and its siblings are still scanned.
                If Not ScanDir(D.FullName) Then Return False 'Рекурсивно сканировать поддиректории
            Next
        Catch ex As Exception
            'Если директория закрыта, то можно ее пропустить, причем полностью!
        End Try
        ' Also reached after an exception was swallowed, so an inaccessible directory counts as
        ' success, and any of its entries not yet visited are silently skipped.
        Return True
    End Function

End Module
