// Stand-in for Microsoft SQL Server, for the tests and the example only; it is not a real server.
// It speaks enough TDS 7.4 for System.Data.SqlClient and runs the work on PostgreSQL.
// Usage: dotnet run -c Release -- [--port 1433] [--database caja] [--schema schema.sql]
using System.Net;
using System.Net.Sockets;
using Npgsql;

namespace SqlServerStandIn;

static class Program
{
    static int Main(string[] args)
    {
        int port = int.Parse(Environment.GetEnvironmentVariable("STANDIN_PORT") ?? "1433");
        string database = Environment.GetEnvironmentVariable("STANDIN_DATABASE") ?? "caja";
        string schema = Environment.GetEnvironmentVariable("STANDIN_SCHEMA");
        string pgBase = Environment.GetEnvironmentVariable("STANDIN_PG") ?? "Host=/var/run/postgresql;Username=root";
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            switch (args[i])
            {
                case "--port": port = int.Parse(args[i + 1]); break;
                case "--database": database = args[i + 1]; break;
                case "--schema": schema = args[i + 1]; break;
                default: Console.Error.WriteLine($"unknown option {args[i]}"); return 2;
            }
        }
        database = database.ToLowerInvariant();
        var builder = new NpgsqlConnectionStringBuilder(pgBase) { Database = "postgres" };
        using (var admin = new NpgsqlConnection(builder.ConnectionString))
        {
            admin.Open();
            // Every start drops and recreates the database, so no data outlives the process,
            // unlike SQL Server, which keeps its databases across restarts.
            Exec(admin, $"DROP DATABASE IF EXISTS \"{database}\" WITH (FORCE)");
            Exec(admin, $"CREATE DATABASE \"{database}\"");
        }
        builder.Database = database;
        string pgConnectionString = builder.ConnectionString;
        using (var setup = new NpgsqlConnection(pgConnectionString))
        {
            setup.Open();
            Exec(setup, "SET DateStyle='ISO, DMY'");
            Exec(setup, "CREATE FUNCTION concat_txt(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2'");
            Exec(setup, "CREATE OPERATOR + (leftarg = text, rightarg = text, function = concat_txt)");
            Exec(setup, "CREATE FUNCTION rtrim(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text'");
            Exec(setup, "CREATE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::integer'");
            if (!string.IsNullOrEmpty(schema))
            {
                if (!File.Exists(schema)) Console.Error.WriteLine($"schema file {schema} not found; starting with an empty database");
                else
                {
                    Translator.RunBatch(setup, File.ReadAllText(schema), new(StringComparer.OrdinalIgnoreCase), out string error);
                    if (error != null) { Console.Error.WriteLine($"schema error: {error}"); return 1; }
                    Console.WriteLine($"schema {schema} loaded");
                }
            }
        }
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"listening on 127.0.0.1:{port}");
        while (true)
        {
            var client = listener.AcceptTcpClient();
            client.NoDelay = true;
            var thread = new Thread(() =>
            {
                using (client)
                {
                    Session session;
                    try { session = new Session(client.GetStream(), pgConnectionString, database); }
                    catch (Exception e) { Console.Error.WriteLine($"cannot open PostgreSQL session: {e.Message}"); return; }
                    session.Run();
                }
            }) { IsBackground = true };
            thread.Start();
        }
    }

    static void Exec(NpgsqlConnection c, string sql)
    {
        using var cmd = new NpgsqlCommand(sql, c);
        cmd.ExecuteNonQuery();
    }
}
