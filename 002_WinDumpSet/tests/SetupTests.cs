/*
 * Runs WinDumpSet.exe against a StandIn server and checks what it leaves behind. Each test takes a
 * new registry folder from Programs.TempFolder and, where a server is needed, a new StandIn whose
 * SQLite files lie in a folder of their own. It runs the program through Programs, then reads the
 * database with StandIn.Query and the stored values with StandIn.Registry. The cases are a setup
 * answering N, a server that does not answer, a second setup on the same database, and answering
 * Y, which starts WinDump.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

public class SetupTests
{
    [Fact]
    public void SetupCreatesTheTablesAndStoresTheConnectionString()
    {
        using var server = new StandIn();
        var registry = Programs.TempFolder();

        // The N answers the question about scanning now, so this run only creates the tables and
        // writes the registry values.
        var output = Programs.Run(registry, "N\n", "WinDumpSet.exe", server.ConnectionString());

        Assert.Contains("Выполнить запоминание состояния системы сейчас (Y/N) ?", output);
        // sqlite_master lists the tables of the ScanDisk.db file that the server writes, and
        // ordering by name fixes the order that Assert.Equal compares.
        var tables = server.Query("select name from sqlite_master where type = 'table' and name like 'My%' order by name").Select(r => r[0]);
        Assert.Equal(new[] { "MyCOM", "MyDRV", "MyFile", "MyGAC", "MyHotfix", "MyServ", "MySoft" }, tables);
        var indexes = server.Query("select name from sqlite_master where type = 'index' order by name").Select(r => r[0]);
        Assert.Equal(new[] { "COM", "DRV", "Dir", "GAC", "SRV", "Soft" }, indexes);
        var values = StandIn.Registry(registry);
        Assert.Equal(server.ConnectionString(), values["WinDump_CN"]);
        // With N given, WinDump stays "0". After a Y it becomes "1" (see
        // AnsweringYesStartsTheScanNumberedOne).
        Assert.Equal("0", values["WinDump"]);
    }

    [Fact]
    public void ServerThatDoesNotAnswerIsReported()
    {
        var registry = Programs.TempFolder();

        // FreePort stops its listener before it returns, so nothing accepts on that port, and
        // Connect Timeout=2 keeps the failed login short.
        var output = Programs.Run(registry, "", "WinDumpSet.exe",
            $"Data Source=127.0.0.1,{StandIn.FreePort()};Initial Catalog=ScanDisk;User ID=sa;Password=secret;Connect Timeout=2");

        Assert.Contains("Не удалось войти в SQL-сервер: ", output);
        // A failed login must leave no values at all under the key.
        Assert.Empty(StandIn.Registry(registry));
    }

    [Fact]
    public void SecondSetupOnTheSameDatabaseLeavesTheRegistryAsItWas()
    {
        using var server = new StandIn();
        var registry = Programs.TempFolder();
        Programs.Run(registry, "N\n", "WinDumpSet.exe", server.ConnectionString());

        // This connection string differs from the first only in User ID, so the last assert can
        // tell which of the two was stored.
        var output = Programs.Run(registry, "N\n", "WinDumpSet.exe", server.ConnectionString("other"));

        Assert.Contains("Не удалось создать таблицы в указанной базе: ", output);
        // Creating a table that already exists fails, and the server's message passes through to
        // the program's output.
        Assert.Contains("already exists", output);
        Assert.Equal(server.ConnectionString(), StandIn.Registry(registry)["WinDump_CN"]);
    }

    [Theory]
    [InlineData(false)]
    [InlineData(true)]
    public void AnsweringYesStartsTheScanNumberedOne(bool fromAnotherFolder)
    {
        using var server = new StandIn();
        var registry = Programs.TempFolder();
        var info = Programs.StartInfo(registry, Path.Combine(Programs.Bin, "WinDumpSet.exe"), server.ConnectionString());
        // With true, the working directory is a new empty folder, so the run must not rely on
        // being started in bin.
        if (fromAnotherFolder) info.WorkingDirectory = Programs.TempFolder();
        // In a process group of its own, so that WinDump, which it starts, is stopped with it.
        info.FileName = "setsid";
        // FileName is now setsid, so mono must come first among its arguments: setsid mono
        // WinDumpSet.exe CONNECTION.
        info.ArgumentList.Insert(0, "mono");
        using var setup = Process.Start(info);
        try
        {
            // Both pipes are drained in the background so that a full pipe cannot block the child
            // while the test waits.
            _ = setup.StandardOutput.ReadToEndAsync();
            _ = setup.StandardError.ReadToEndAsync();
            setup.StandardInput.Write("Y\n");
            setup.StandardInput.Close();

            // Started with no argument, WinDump scans all of /: seeing its first rows is enough.
            Assert.True(SpinWait.SpinUntil(() => Try(() => server.Query("select Num from MyGAC").Count > 0), TimeSpan.FromSeconds(60)));
            // Every row written so far belongs to scan number 1, and SQLite integers come back as
            // long.
            Assert.All(server.Query("select Num from MyGAC"), row => Assert.Equal(1L, row[0]));
            Assert.Equal("1", StandIn.Registry(registry)["WinDump"]);
        }
        finally
        {
            // setsid makes the child the leader of a new group whose id is its pid, so -KILL to
            // the negative id stops WinDump as well.
            Process.Start("kill", $"-KILL -- -{setup.Id}").WaitForExit();
        }
    }

    static bool Try(Func<bool> condition)
    {
        // Any exception counts as "not yet", so SpinUntil keeps polling until it times out.
        try { return condition(); } catch (Exception) { return false; }
    }
}
