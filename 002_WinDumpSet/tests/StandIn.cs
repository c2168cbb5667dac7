/*
 * Starts the SqlServer program from bin under dotnet on a free loopback port, with a new temporary
 * folder for its database files. It also reads those files directly through Microsoft.Data.Sqlite
 * and parses the values.xml files that Mono keeps for registry keys. Tests hold one instance per
 * case in a using, and Dispose stops the process and deletes its folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Xml.Linq;
using Microsoft.Data.Sqlite;

/// <summary>The SQL Server stand-in from stubs/, on a free port with a database folder of its own.</summary>
sealed class StandIn : IDisposable
{
    public readonly string Folder = Programs.TempFolder();
    public readonly int Port = FreePort();
    readonly Process server;

    public StandIn()
    {
        var info = new ProcessStartInfo("dotnet") { RedirectStandardOutput = true, UseShellExecute = false };
        info.ArgumentList.Add(Path.Combine(Programs.Bin, "SqlServer", "SqlServer.dll"));
        info.ArgumentList.Add(Port.ToString());
        info.ArgumentList.Add(Folder);
        server = Process.Start(info);
        // The server prints its first line only after listener.Start, so reading it waits until
        // connections can be accepted.
        server.StandardOutput.ReadLine(); // listening
    }

    public static int FreePort()
    {
        // Port 0 makes the system choose an unused port, which is read back and then released.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }

    /// <summary>
    /// Only User ID varies, which lets a test make two connection strings for the same database.
    /// </summary>
    public string ConnectionString(string user = "sa") =>
        $"Data Source=127.0.0.1,{Port};Initial Catalog=ScanDisk;User ID={user};Password=secret";

    /// <summary>The rows of a query on the database ScanDisk, each as its columns' values.</summary>
    public List<object[]> Query(string sql)
    {
        // With pooling off, no connection stays open on the file after the query, so Dispose can
        // delete the folder.
        using var db = new SqliteConnection($"Data Source={Path.Combine(Folder, "ScanDisk.db")};Pooling=False");
        db.Open();
        using var command = db.CreateCommand();
        command.CommandText = sql;
        using var reader = command.ExecuteReader();
        var rows = new List<object[]>();
        while (reader.Read())
        {
            var row = new object[reader.FieldCount];
            // GetValues fills one object per column, in select order.
            reader.GetValues(row);
            rows.Add(row);
        }
        return rows;
    }

    /// <summary>The values under HKLM\SOFTWARE\ZENLAVEL in Mono's registry folder; none if the key is missing.</summary>
    public static Dictionary<string, string> Registry(string folder)
    {
        var file = Path.Combine(folder, "LocalMachine", "software", "zenlavel", "values.xml");
        if (!File.Exists(file)) return new Dictionary<string, string>();
        // Each value element becomes one entry, keyed by its name attribute, with the element's
        // text as the value.
        return XDocument.Load(file).Root.Elements("value").ToDictionary(v => (string)v.Attribute("name"), v => v.Value);
    }

    public void Dispose()
    {
        // The process is killed and awaited before the folder is deleted, so it no longer holds
        // the .db files.
        server.Kill();
        server.WaitForExit();
        server.Dispose();
        Directory.Delete(Folder, true);
    }
}
