/*
 * Starts one server process on a free loopback port, with its own temporary Root folder and a
 * fixed sa password, and shares it with every test in the "SQL" collection. The constructor finds
 * the server DLL from the repository root, launches it and waits until it accepts TCP connections.
 * Dispose clears pooled connections, stops the process and deletes Root.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Xunit;

namespace PrireVik.Tests
{
    /// <summary>
    /// Starts the SQL Server stand-in (stubs/SqlServer) on a free local port with a fresh data folder
    /// (no database but master). One server for all tests of the "SQL" collection.
    /// </summary>
    public sealed class SqlServerFixture : IDisposable
    {
        public const string Password = "MutTest1";
        public readonly string Root = Path.Combine(Path.GetTempPath(), "mut-sql-" + Guid.NewGuid().ToString("N"));
        public readonly int Port;
        public readonly string ServerDll;
        readonly Process process;

        public static string RepoRoot
        {
            get
            {
                var dir = AppDomain.CurrentDomain.BaseDirectory;
                // Walks up from the test binaries' folder until it finds the one holding
                // PrireVik.sln; TrimEnd('/') stops GetDirectoryName from returning the same folder
                // when the path ends in a slash.
                while (!File.Exists(Path.Combine(dir, "PrireVik.sln")))
                    dir = Path.GetDirectoryName(dir.TrimEnd('/'));
                return dir;
            }
        }

        public string Server => "127.0.0.1," + Port;

        public SqlServerFixture()
        {
            ServerDll = Path.Combine(RepoRoot, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll");
            // Port 0 makes the OS choose a free port, which is read and then released for the
            // server to bind.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Directory.CreateDirectory(Root);
            process = RunServer($"--port {Port} --root \"{Root}\" --password {Password}");
            // Tries up to 100 times, 100 ms apart (about 10 seconds), and stops at the first
            // successful connect; if none succeeds the constructor returns anyway.
            for (int i = 0; i < 100; i++)
            {
                try { using (new TcpClient("127.0.0.1", Port)) break; }
                catch (SocketException) { System.Threading.Thread.Sleep(100); }
            }
        }

        public string ConnectionString(string database = "master") =>
            $"Data Source={Server};Initial Catalog={database};User ID=sa;Password={Password}";

        public Process RunServer(string arguments)
        {
            var start = new ProcessStartInfo("dotnet", $"\"{ServerDll}\" {arguments}") { UseShellExecute = false };
            return Process.Start(start);
        }

        public void Dispose()
        {
            // Closes pooled client connections before the server is killed.
            SqlConnection.ClearAllPools();
            if (!process.HasExited) process.Kill();
            process.WaitForExit();
            Directory.Delete(Root, true);
        }
    }

    /// <summary>
    /// Binds the fixture to the "SQL" collection, so xUnit creates one instance for all its test
    /// classes and disposes it after them.
    /// </summary>
    [CollectionDefinition("SQL")]
    public class SqlCollection : ICollectionFixture<SqlServerFixture> { }
}
