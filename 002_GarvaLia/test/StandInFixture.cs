/*
 * The StandIn collection shares one fixture, so a single server process serves every test and is
 * killed in Dispose after the last one. The constructor walks up from the build folder to the
 * directory that holds stubs. It then runs the server DLL with dotnet on two free ports and a new
 * temporary data folder, and waits for its first output line.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using GarvaLia;
using Xunit;

namespace GarvaLia.Tests
{
    /// <summary>
    /// Starts the SQL Server stand-in of stubs/ on a free loopback port with a fresh data folder,
    /// and points Constantes_Entorno.Instance.o_conexion at it.
    /// </summary>
    public class StandInFixture : IDisposable
    {
        private readonly Process server;
        public readonly O_Conexion Conexion;

        public StandInFixture()
        {
            var root = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(root, "stubs"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
            var data = Path.Combine(Path.GetTempPath(), "garvalia-" + Guid.NewGuid().ToString("N"));
            int port = FreePort();
            server = Process.Start(new ProcessStartInfo("dotnet",
                $"\"{Path.Combine(root, "stubs/ServerStandIn/bin/Debug/net10.0/ServerStandIn.dll")}\" --sql-port {port} --web-port {FreePort()} --data \"{data}\"")
            { UseShellExecute = false, RedirectStandardOutput = true });
            // ReadLine blocks until the server writes. Any other first line, or the end of its
            // output, fails the fixture.
            if (server.StandardOutput.ReadLine() != "ready") throw new InvalidOperationException("the stand-in did not start");
            // The server opens the database named by Initial Catalog.
            Conexion = new O_Conexion { ConnectionString = $"Data Source=127.0.0.1,{port};Initial Catalog=pruebas;User ID=sa;Password=sa;Encrypt=false" };
            Constantes_Entorno.Instance.o_conexion.ConnectionString = Conexion.ConnectionString;
        }

        /// <summary>
        /// Binding port 0 lets the system choose an unused loopback port. The listener is stopped
        /// at once so that the server can bind that port.
        /// </summary>
        private static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public void Dispose()
        {
            server.Kill();
        }
    }

    [CollectionDefinition("StandIn")]
    public class StandInCollection : ICollectionFixture<StandInFixture> { }
}
