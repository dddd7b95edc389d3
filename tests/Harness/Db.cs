using System;
using System.Configuration;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;

namespace TestHarness
{
    /// <summary>The SQL Server stand-in on a free loopback port with a fresh database, for tests of the classes.</summary>
    public static class Db
    {
        static readonly Lazy<string> connectionString = new Lazy<string>(Start);

        /// <summary>Starts the stand-in on first use; ConnectionStrings["MelretroRADIUS"] then names it too.</summary>
        public static string ConnectionString => connectionString.Value;

        public static string Top
        {
            get
            {
                var dir = AppDomain.CurrentDomain.BaseDirectory;
                while (!File.Exists(Path.Combine(dir, "RalveRen.sln"))) dir = Path.GetDirectoryName(dir);
                return dir;
            }
        }

        static string Start()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var db = Path.Combine(Path.GetTempPath(), "radius-test-" + port + ".db");
            File.Delete(db);
            var p = Process.Start(new ProcessStartInfo("dotnet", string.Format("stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll --port {0} --db {1} --schema RalveRen/db/schema.sql", port, db))
            {
                WorkingDirectory = Top, UseShellExecute = false, RedirectStandardOutput = true
            });
            EventHandler stop = (s, e) => { try { p.Kill(); } catch { } };
            AppDomain.CurrentDomain.ProcessExit += stop;
            AppDomain.CurrentDomain.DomainUnload += stop;
            string line;
            while ((line = p.StandardOutput.ReadLine()) != null && !line.StartsWith("listening")) { }
            string cs = "Data Source=127.0.0.1," + port + ";Initial Catalog=MelretroRADIUS;User ID=sa;Password=sa";
            Register(cs);
            return cs;
        }

        // The test host reads no config of ours: put the connection string where Utility.GetConnectionString() looks.
        static void Register(string cs)
        {
            var settings = ConfigurationManager.ConnectionStrings;
            typeof(ConfigurationElementCollection).BaseType.GetField("readOnly", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(settings, false);
            settings.Remove("MelretroRADIUS");
            settings.Add(new ConnectionStringSettings("MelretroRADIUS", cs, "System.Data.SqlClient"));
        }

        /// <summary>Runs SQL with its values as parameters @p0, @p1, ...; gives the first column of the first row.</summary>
        public static object Scalar(string cs, string sql, params object[] values)
        {
            using (var conn = new SqlConnection(cs))
            using (var cmd = new SqlCommand(sql, conn))
            {
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
                conn.Open();
                return cmd.ExecuteScalar();
            }
        }
    }
}
