/*
 * Sets up a database for a system-state scanner from one console argument, a SQL Server connection
 * string. Main opens a shared static connection with it and runs seven CREATE TABLE batches on it
 * in a fixed order. It then closes the connection and saves the string in a subkey of SOFTWARE
 * under the LocalMachine registry hive. A failure to connect or to create a table prints the
 * error, waits for Enter and returns before anything reaches the registry. After a successful
 * setup the user is asked whether to start WinDump.exe from the program's folder.
 */
using System;
using System.Collections.ObjectModel;
using System.Data.SqlClient;
using System.Diagnostics;
using Microsoft.Win32;

namespace WinDumpSet
{
    /// <summary>
    /// All state is static: the connection and the seven commands are built once when the type
    /// loads, and only Main uses them.
    /// </summary>
    internal static class WinDumpSet
    {
        /// <summary>
        /// Created with no connection string. Main assigns one from the first argument before
        /// calling Open, and the field is not used before that.
        /// </summary>
        private static SqlConnection CN = new SqlConnection("");
        /// <summary>
        /// Each command is one batch. It holds a CREATE TABLE and, except for MyHotfix, a CREATE
        /// NONCLUSTERED INDEX after it. Every table has an identity key i and ends with Date,
        /// ToLast and Num. MD5 is binary(16), the size of an MD5 digest. The indexed Dir is
        /// nvarchar(450), which is 900 bytes and stays within SQL Server's 900-byte index key
        /// limit.
        /// </summary>
        private static SqlCommand CMD_CR1 = new SqlCommand("CREATE TABLE [dbo].[MyFile]( " +
"\t[i] [int] IDENTITY(1,1) NOT NULL, " +
"\t[Dir] [nvarchar](450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " +
"\t[FileName] [nvarchar](450) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[CreationTime] [datetime] NULL, " +
"\t[LastWriteTime] [datetime] NULL, " +
"\t[Length] [bigint] NULL, " +
"\t[MD5] [binary](16) NULL, " +
"\t[Date] [datetime]  NOT NULL, " +
"\t[ToLast] [int] NULL, " +
"\t[Num] [int] NOT NULL " +
") ON [PRIMARY];" +
"CREATE NONCLUSTERED INDEX [Dir] ON [dbo].[MyFile] " +
"( " +
"\t[Dir] ASC " +
")");
        /// <summary>
        /// The indexed FullName is also nvarchar(450), so its key is likewise 900 bytes at most.
        /// </summary>
        private static SqlCommand CMD_CR2 = new SqlCommand("CREATE TABLE [dbo].[MyGAC]( " +
"\t[i] [int] IDENTITY(1,1) NOT NULL, " +
"\t[Name] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " +
"\t[Version] [nvarchar](50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[FullName] [nvarchar](450) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL, " +
"\t[Date] [datetime] NOT NULL, " +
"\t[ToLast] [int] NULL, " +
"\t[Num] [int] NOT NULL " +
") ON [PRIMARY];" +
"CREATE NONCLUSTERED INDEX [GAC] ON [dbo].[MyGAC] " +
"( " +
"\t[FullName] ASC " +
")");
        /// <summary>
        /// Unlike the other tables, MySoft allows NULL in Date and Num. Its index is on
        /// IdentifyingNumber.
        /// </summary>
        private static SqlCommand CMD_CR3 = new SqlCommand("CREATE TABLE [dbo].[MySoft]( " +
"\t[i] [int] IDENTITY(1,1) NOT NULL, " +
"\t[Accesses] [smallint] NULL, " +
"\t[Attributes] [smallint] NULL, " +
"\t[Caption] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Description] [nvarchar](512) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[IdentifyingNumber] [nvarchar](38) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[InstallDate] [datetime] NULL, " +
"\t[InstallState] [smallint] NULL, " +
"\t[LastUse] [nvarchar](50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Name] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ProductName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Status] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Vendor] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Version] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Date] [datetime] NULL, " +
"\t[ToLast] [int] NULL, " +
"\t[Num] [int] NULL " +
") ON [PRIMARY];" +
"CREATE NONCLUSTERED INDEX [Soft] ON [dbo].[MySoft] " +
"( " +
"\t[IdentifyingNumber] ASC " +
")");
        /// <summary>
        /// MyCOM is indexed on ComponentId. Control, Insertable and JavaClass are bit columns and
        /// the rest are text.
        /// </summary>
        private static SqlCommand CMD_CR4 = new SqlCommand("CREATE TABLE [dbo].[MyCOM]( " +
"\t[i] [int] IDENTITY(1,1) NOT NULL, " +
"\t[AppID] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[AutoConvertToClsid] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[AutoTreatAsClsid] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Caption] [nvarchar](512) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ComponentId] [nvarchar](38) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Control] [bit] NULL, " +
"\t[DefaultIcon] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Description] [nvarchar](512) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[InprocHandler] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[InprocHandler32] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[InprocServer] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[InprocServer32] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Insertable] [bit] NULL, " +
"\t[JavaClass] [bit] NULL, " +
"\t[LocalServer] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[LocalServer32] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[LongDisplayName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ProgId] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[SettingID] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ShortDisplayName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ThreadingModel] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ToolBoxBitmap32] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[TreatAsClsid] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[TypeLibraryId] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Version] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[VersionIndependentProgId] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Date] [datetime] NOT NULL, " +
"\t[ToLast] [int] NULL, " +
"\t[Num] [int] NOT NULL " +
") ON [PRIMARY];" +
"CREATE NONCLUSTERED INDEX [COM] ON [dbo].[MyCOM] " +
"( " +
"\t[ComponentId] ASC " +
")");
        /// <summary>
        /// MyHotfix is the only table created without an index, so this batch holds a single
        /// statement.
        /// </summary>
        private static SqlCommand CMD_CR5 = new SqlCommand("CREATE TABLE [dbo].[MyHotfix]( " +
"\t[i] [int] IDENTITY(1,1) NOT NULL, " +
"\t[Caption] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[CSName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Description] [nvarchar](512) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[FixComments] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[HotFixID] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[InstallDate] [datetime] NULL, " +
"\t[InstalledBy] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[InstalledOn] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Name] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ServicePackInEffect] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Status] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Date] [datetime] NOT NULL, " +
"\t[ToLast] [int] NULL, " +
"\t[Num] [int] NOT NULL " +
") ON [PRIMARY]");
        /// <summary>
        /// MyDRV shares most of its columns with MyServ. Its indexed Name is nvarchar(158), where
        /// MyServ's is nvarchar(50).
        /// </summary>
        private static SqlCommand CMD_CR6 = new SqlCommand("CREATE TABLE [dbo].[MyDRV]( " +
"\t[i] [int] IDENTITY(1,1) NOT NULL, " +
"\t[AcceptPause] [bit] NULL, " +
"\t[AcceptStop] [bit] NULL, " +
"\t[Caption] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[CreationClassName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Description] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[DesktopInteract] [bit] NULL, " +
"\t[DisplayName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ErrorControl] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ExitCode] [int] NULL, " +
"\t[InstallDate] [datetime] NULL, " +
"\t[Name] [nvarchar](158) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[PathName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ServiceSpecificExitCode] [int] NULL, " +
"\t[ServiceType] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Started] [bit] NULL, " +
"\t[StartMode] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[StartName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[State] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Status] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[SystemCreationClassName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[SystemName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[TagId] [int] NULL, " +
"\t[Date] [datetime] NOT NULL, " +
"\t[ToLast] [int] NULL, " +
"\t[Num] [int] NOT NULL " +
") ON [PRIMARY];" +
"CREATE NONCLUSTERED INDEX [DRV] ON [dbo].[MyDRV] " +
"( " +
"\t[Name] ASC " +
")");
        /// <summary>
        /// MyServ has the same columns as MyDRV plus CheckPoint, ProcessId and WaitHint, and it is
        /// indexed on Name.
        /// </summary>
        private static SqlCommand CMD_CR7 = new SqlCommand("CREATE TABLE [dbo].[MyServ]( " +
"\t[i] [int] IDENTITY(1,1) NOT NULL, " +
"\t[AcceptPause] [bit] NULL, " +
"\t[AcceptStop] [bit] NULL, " +
"\t[Caption] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[CheckPoint] [int] NULL, " +
"\t[CreationClassName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Description] [nvarchar](512) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[DesktopInteract] [bit] NULL, " +
"\t[DisplayName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ErrorControl] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ExitCode] [int] NULL, " +
"\t[InstallDate] [datetime] NULL, " +
"\t[Name] [nvarchar](50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[PathName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[ProcessId] [int] NULL, " +
"\t[ServiceSpecificExitCode] [int] NULL, " +
"\t[ServiceType] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Started] [bit] NULL, " +
"\t[StartMode] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[StartName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[State] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[Status] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[SystemCreationClassName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[SystemName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " +
"\t[TagId] [int] NULL, " +
"\t[WaitHint] [int] NULL, " +
"\t[Date] [datetime] NOT NULL, " +
"\t[ToLast] [int] NULL, " +
"\t[Num] [int] NOT NULL " +
") ON [PRIMARY];" +
"CREATE NONCLUSTERED INDEX [SRV] ON [dbo].[MyServ] " +
"( " +
"\t[Name] ASC " +
")");

        /// <summary>
        /// Runs the main thread as a single-threaded COM apartment.
        /// </summary>
        [STAThread]
        public static void Main()
        {
            // The banner is printed before the arguments are checked, so it also appears in help
            // mode.
            Console.WriteLine("Сканер состояния Windows (С) ZENLAVEL. Установка связи с SQL-сервером.");
            Console.WriteLine();
            // CommandLineArgs leaves out the executable's path, so args[0] is the first argument
            // the user typed.
            ReadOnlyCollection<string> args = My.MyProject.Application.CommandLineArgs;
            // A help request is any single argument that matches one of these switches, or no
            // arguments at all.
            if (args.Count == 0 || args.Contains("/?") || args.Contains("?") || args.Contains("/Help") || args.Contains("Help") || args.Contains("/H") || args.Contains("H") || args.Contains("/h") || args.Contains("h"))
            {
                // Help mode only prints usage, then falls through to the end of Main without
                // touching the database or the registry.
                Console.WriteLine("Программа принимает один параметр - строка подключения к SQL-серверу, например:");
                Console.WriteLine("\"Data Source=sqlserver.example;Initial Catalog=ScanDisk;Integrated Security=True\"");
                Console.WriteLine("Эта строка задается ОДИН раз при первом вызове проги и запоминается в реестре.");
                Console.WriteLine("При задании этой строки в указанной базе создается необходимая структура данных.");
            }
            else
            {
                // Only the first argument is used and any others are ignored. A connection string
                // that contains spaces has to be quoted so it arrives as one argument, as in the
                // help example.
                CN.ConnectionString = args[0];
                try
                {
                    // Server and login errors come out of Open and are caught here. A string that
                    // cannot be parsed already throws at the assignment above, which is outside
                    // this try.
                    CN.Open();
                }
                catch (Exception ex)
                {
                    Console.WriteLine("Не удалось войти в SQL-сервер: " + ex.Message);
                    // Waits for Enter so the message can be read before Main returns.
                    Console.ReadLine();
                    return;
                }
                try
                {
                    // The commands run in order on the one open connection, and each must be bound
                    // to it before it executes. If one throws, the tables created before it stay
                    // in the database and the later ones are not created. CREATE TABLE fails when
                    // the table already exists, so a second setup against the same database stops
                    // here.
                    CMD_CR1.Connection = CN;
                    CMD_CR1.ExecuteNonQuery();
                    CMD_CR2.Connection = CN;
                    CMD_CR2.ExecuteNonQuery();
                    CMD_CR3.Connection = CN;
                    CMD_CR3.ExecuteNonQuery();
                    CMD_CR4.Connection = CN;
                    CMD_CR4.ExecuteNonQuery();
                    CMD_CR5.Connection = CN;
                    CMD_CR5.ExecuteNonQuery();
                    CMD_CR6.Connection = CN;
                    CMD_CR6.ExecuteNonQuery();
                    CMD_CR7.Connection = CN;
                    CMD_CR7.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    // Returning here skips the registry write below. The connection string is
                    // saved only when all seven batches succeed.
                    Console.WriteLine("Не удалось создать таблицы в указанной базе: " + ex.Message);
                    Console.ReadLine();
                    return;
                }
                // The connection is needed only to create the tables, so it is closed before the
                // registry work.
                CN.Close();
                // Opening SOFTWARE under LocalMachine for writing requires permission to write
                // there. Main does not catch an exception thrown from this block.
                using (RegistryKey TheKey = My.MyProject.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE", true))
                {
                    // CreateSubKey opens the subkey when it already exists, so a repeated setup
                    // overwrites both values.
                    using (RegistryKey SubKey = TheKey.CreateSubKey("ZENLAVEL"))
                    {
                        // The stored connection string is exactly the first argument. The second
                        // value is written as the integer 0.
                        SubKey.SetValue("WinDump_CN", args[0]);
                        SubKey.SetValue("WinDump", 0);
                    }
                }
                Console.WriteLine("Программа проинициализирована." + "\r\n" + "Выполнить запоминание состояния системы сейчас (Y/N) ?");
                // ReadLine returns null at end of input. Null matches neither accepted answer, so
                // the program simply ends.
                string S = Console.ReadLine();
                // Only an exact "Y" or "y" starts the scan, and any other input just ends the
                // program. WinDump.exe is started from this program's folder, and runs there.
                if (S == "Y" || S == "y") Process.Start(new ProcessStartInfo(AppDomain.CurrentDomain.BaseDirectory + "WinDump.exe")
                    { WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory });
            }
        }
    }
}
