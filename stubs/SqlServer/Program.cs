// SQL Server stand-in (stubs/): not SQL Server. A small TDS server on 127.0.0.1 that the
// services' own System.Data.SqlClient connects to unchanged, and that hands every statement to
// SQLite, one SQLite file per database name. Settings: SQLSTUB_PORT (default 14330) and
// SQLSTUB_DATA (the folder of the database files, default ./ledgers).
//
//   SqlServerStandIn                          serve
//   SqlServerStandIn --create NAME FILE...    create database NAME and run each SQL file in it
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

public static class Program
{
    public static int Main(string[] args)
    {
        string folder = Environment.GetEnvironmentVariable("SQLSTUB_DATA") ?? "ledgers";
        Directory.CreateDirectory(folder);
        var databases = new Databases(folder);

        if (args.Length >= 2 && args[0] == "--create")
        {
            databases.Create(args[1]);
            using var ledger = databases.Open(args[1]);
            foreach (string file in args.Skip(2))
            {
                foreach (string statement in Translator.Split(File.ReadAllText(file)))
                {
                    using var reader = ledger.Execute(statement, null);
                }
            }
            Console.WriteLine($"created {args[1]} in {Path.GetFullPath(folder)}");
            return 0;
        }

        int port = int.Parse(Environment.GetEnvironmentVariable("SQLSTUB_PORT") ?? "14330");
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1,{port}, databases in {Path.GetFullPath(folder)}");
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => new TdsSession(client, databases).Run()) { IsBackground = true }.Start();
        }
    }
}
