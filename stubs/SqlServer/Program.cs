// A stand-in for SQL Server, for running and testing this project where no SQL Server can be had.
// It is not SQL Server: it speaks just enough of the TDS protocol for Mono's System.Data.SqlClient
// (PRELOGIN, LOGIN7, SQL batches and sp_executesql calls) and hands each statement on to SQLite
// through Microsoft.Data.Sqlite, one file NAME.db for each database NAME.
// Usage: dotnet SqlServer.dll [PORT (1433)] [FOLDER (.)]
using System.Net;
using System.Net.Sockets;

int port = args.Length > 0 ? int.Parse(args[0]) : 1433;
string folder = Path.GetFullPath(args.Length > 1 ? args[1] : ".");
Directory.CreateDirectory(folder);

var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, databases in {folder}");
while (true)
{
    var client = await listener.AcceptTcpClientAsync();
    _ = Task.Run(() => new SqlServer.Session(client, folder).Run());
}
