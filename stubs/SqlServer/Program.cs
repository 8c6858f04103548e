// Stand-in for Microsoft SQL Server Express (the SQLEXPRESS instance the program's data layer, DbSetup,
// connects to as Data Source=.\SQLExpress), which is not to be had on Debian. It listens on 127.0.0.1 only:
// UDP 1434 answers the SQL Server Browser's instance lookup with the TCP port, and that port speaks TDS 7.4 to
// System.Data.SqlClient (no encryption; the login is accepted as given, its password is not looked at).
// Statements run on SQLite through Microsoft.Data.Sqlite, one database file per database at the path CREATE
// DATABASE names; BACKUP and RESTORE copy those files. Paths are resolved as Mono (MONO_IOMAP=all) resolves the
// client's, so both must run from the same working directory: the repository root (see start.sh).
//
//   mono SqlServer.exe [--port N] [--instance SQLEXPRESS] [--data DIR] [--parent PID] [--trace]
//
// It stops on SIGTERM (start.sh stop) or when the parent process (--parent, else the one that started it) ends.
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace SqlServerStandIn
{
    static class Program
    {
        public static bool Trace;

        static int Main(string[] args)
        {
            int port = 0, parent = 0;
            string instance = "SQLEXPRESS";
            // The instance's own folders as the client's Mono sees DbSetup's paths to them.
            string root = "c:/Program Files/Microsoft SQL Server/";
            string data = root + "MSSQL14.SQLEXPRESS/MSSQL/DATA";
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--port") port = int.Parse(args[++i]);
                else if (args[i] == "--instance") instance = args[++i];
                else if (args[i] == "--data") data = args[++i];
                else if (args[i] == "--parent") parent = int.Parse(args[++i]);
                else if (args[i] == "--trace") Trace = true;
            }
            foreach (var v in new[] { "MSSQL10", "MSSQL14" }) Directory.CreateDirectory(root + v + ".SQLEXPRESS/MSSQL/backup");
            var engine = new Engine(data);

            var tcp = new TcpListener(IPAddress.Loopback, port);
            tcp.Start();
            port = ((IPEndPoint)tcp.LocalEndpoint).Port;
            // Bound exclusively: with two instances on the port, lookups would reach either at random.
            var udp = new UdpClient { ExclusiveAddressUse = true };
            try { udp.Client.Bind(new IPEndPoint(IPAddress.Loopback, 1434)); }
            catch (SocketException)
            {
                Console.WriteLine("UDP 127.0.0.1:1434 is in use: another SQL Server stand-in is running; stop it first.");
                return 1;
            }
            Start(() => Browser(udp, instance, port));
            if (parent == 0) parent = ParentPid();
            Start(() => { while (Alive(parent)) Thread.Sleep(250); Process.GetCurrentProcess().Kill(); });
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + port + ", instance " + instance + " (browser on UDP 127.0.0.1:1434)");

            while (true)
            {
                var client = tcp.AcceptTcpClient();
                client.NoDelay = true;
                Start(() =>
                {
                    try { new TdsSession(client.GetStream(), engine).Run(); }
                    catch (IOException) { }
                    catch (Exception e) { Console.WriteLine("session ended: " + e); }
                    finally { client.Close(); }
                });
            }
        }

        static void Start(ThreadStart body) { new Thread(body) { IsBackground = true }.Start(); }

        /// <summary>SQL Server Resolution Protocol: a lookup of this instance (or of all) gets its TCP port.</summary>
        static void Browser(UdpClient udp, string instance, int port)
        {
            byte[] reply = Encoding.ASCII.GetBytes("ServerName;" + Environment.MachineName + ";InstanceName;" + instance + ";IsClustered;No;Version;14.0.1000.169;tcp;" + port + ";;");
            byte[] packet = new byte[reply.Length + 3];
            packet[0] = 0x05; packet[1] = (byte)reply.Length; packet[2] = (byte)(reply.Length >> 8);
            Buffer.BlockCopy(reply, 0, packet, 3, reply.Length);
            while (true)
            {
                var from = new IPEndPoint(IPAddress.Any, 0);
                byte[] req;
                // A reply to a client that has already gone comes back as an error on the next receive.
                try { req = udp.Receive(ref from); } catch (SocketException) { continue; }
                if (req.Length == 0) continue;
                string asked = Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd('\0');
                if (Trace) Console.WriteLine("lookup " + req[0] + " '" + asked + "' from " + from);
                if (req[0] == 0x02 || req[0] == 0x03 || (req[0] == 0x04 && asked.Equals(instance, StringComparison.OrdinalIgnoreCase)))
                    udp.Send(packet, packet.Length, from);
            }
        }

        // kill(pid, 0) asks the kernel of this process's own pid namespace, which the mounted /proc may not show.
        [DllImport("libc", SetLastError = true)]
        static extern int kill(int pid, int signal);

        static bool Alive(int pid)
        {
            if (kill(pid, 0) != 0 && Marshal.GetLastWin32Error() != 1) return false; // 1: EPERM, alive but not ours
            try { string stat = File.ReadAllText("/proc/" + pid + "/stat"); return stat[stat.LastIndexOf(')') + 2] != 'Z'; }
            catch (IOException) { return true; }
        }

        static int ParentPid()
        {
            string stat = File.ReadAllText("/proc/self/stat");
            return int.Parse(stat.Substring(stat.LastIndexOf(')') + 2).Split(' ')[1]);
        }
    }
}
