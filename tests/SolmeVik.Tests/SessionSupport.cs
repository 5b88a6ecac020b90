using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Threading;
using ChatServer;
using SolmeVik;
using Xunit;

namespace SolmeVik.Tests
{
    /// <summary>
    /// A TESecurity with every event caught for the tests to wait on. The events come on pool
    /// threads, so each one sets a ManualResetEvent or fills a queue.
    /// TESecurity reads its server key from CurrentDirectory + "\\net.dll": the ChatServer's
    /// net.dll is copied to this output directory, which becomes the current directory, and the
    /// backslash needs MONO_IOMAP=all under Mono.
    /// </summary>
    public sealed class SessionClient
    {
        public readonly TESecurity Tes;
        public readonly ManualResetEvent LoginOk = new ManualResetEvent(false);
        public readonly ManualResetEvent LoginCmd = new ManualResetEvent(false);
        public readonly ManualResetEvent LoginFailed = new ManualResetEvent(false);
        public readonly ManualResetEvent Lost = new ManualResetEvent(false);
        public readonly BlockingCollection<byte[]> Packets = new BlockingCollection<byte[]>();
        public int UserId;
        public int LocalIP;
        public string WebServer;
        public byte[] LoginCmdPacket;

        public static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);

        static SessionClient()
        {
            // CHATSERVER_LOG=1 also shows SolmeVik's own trace (AuxUtils.TENet2TraceSource).
            if (Environment.GetEnvironmentVariable("CHATSERVER_LOG") != null)
            {
                var ts = (TraceSource)typeof(AuxUtils).GetField("TENet2TraceSource_",
                    System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null);
                ts.Switch.Level = SourceLevels.All;
                ts.Listeners.Add(new TextWriterTraceListener(Console.Error));
                Trace.AutoFlush = true;
            }
        }

        public SessionClient(TESecurity.ConnectionMode mode)
        {
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            if (!System.IO.File.Exists(Environment.CurrentDirectory + "\\net.dll"))
                throw new InvalidOperationException("TESecurity can't see " + Environment.CurrentDirectory
                    + "\\net.dll: under Mono run the tests with MONO_IOMAP=all");
            Tes = new TESecurity(mode);
            Tes.evLoginOk += (id, ip, web) => { UserId = id; LocalIP = ip; WebServer = web; LoginOk.Set(); };
            Tes.evLoginCmd += p => { LoginCmdPacket = p; LoginCmd.Set(); };
            Tes.evLoginFailed += () => LoginFailed.Set();
            Tes.evLostConnection += () => Lost.Set();
            Tes.evPacketReceived += p => Packets.Add(p);
        }

        /// <summary>Login as IMApp.Connect does it: regData [4][Serial2\0]["1.00"\0].</summary>
        public void Connect(Server server, string user, string password)
        {
            Login(server, user, password, RegData(4, "TESTSERIAL", "1.00"));
        }

        public void Login(Server server, string user, string password, byte[] regData)
        {
            Tes.login(user, password, "127.0.0.1", "127.0.0.1", (ushort)server.TcpPort, 1, regData);
        }

        public static byte[] RegData(byte kind, params string[] strings)
        {
            byte[] buf = new byte[1000];
            PacketUtil p = new PacketUtil(buf);
            p.addByte(kind);
            foreach (string s in strings)
                p.addString(s);
            Array.Resize(ref buf, p.getCursor());
            return buf;
        }

        /// <summary>The connection's shutDown(true), as a failed send or keep-alive calls it.</summary>
        public void LoseConnection()
        {
            object conexion = typeof(TESecurity).GetField("conexion",
                System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(Tes);
            conexion.GetType().GetMethod("shutDown").Invoke(conexion, new object[] { true });
        }

        /// <summary>Waits for one packet from the server; null when none came in time.</summary>
        public byte[] NextPacket(TimeSpan timeout)
        {
            byte[] p;
            return Packets.TryTake(out p, timeout) ? p : null;
        }
    }

    /// <summary>
    /// Starts ChatServer in-process on loopback: TCP on a free port, HTTP only when a port is
    /// given. Every payload a client sends is queued in Received.
    /// </summary>
    public sealed class TestServer : IDisposable
    {
        public readonly Server Server;
        public readonly BlockingCollection<Tuple<int, byte[]>> Received = new BlockingCollection<Tuple<int, byte[]>>();

        public TestServer(int httpPort = 0, Server server = null)
        {
            Server = server ?? new Server(0, httpPort);
            Server.PacketReceived += (s, p) => Received.Add(Tuple.Create(s.UserId, p));
            if (Environment.GetEnvironmentVariable("CHATSERVER_LOG") != null)
                Server.Log = Console.Error;
            Server.Start();
        }

        /// <summary>A user name no other test (or leftover client of one) uses.</summary>
        public static string NewUser(string prefix)
        {
            return prefix + Guid.NewGuid().ToString("N").Substring(0, 8);
        }

        /// <summary>A new client of that mode, logged in as user with password "pw".</summary>
        public SessionClient Connected(TESecurity.ConnectionMode mode, string user)
        {
            var c = new SessionClient(mode);
            c.Connect(Server, user, "pw");
            Assert.True(c.LoginOk.WaitOne(SessionClient.Wait), "no evLoginOk");
            return c;
        }

        public Tuple<int, byte[]> NextReceived(TimeSpan timeout)
        {
            Tuple<int, byte[]> r;
            return Received.TryTake(out r, timeout) ? r : null;
        }

        /// <summary>Polls cond every 50 ms until it holds or the timeout passes.</summary>
        public static bool WaitFor(Func<bool> cond, TimeSpan timeout)
        {
            Stopwatch sw = Stopwatch.StartNew();
            while (!cond())
            {
                if (sw.Elapsed > timeout)
                    return false;
                Thread.Sleep(50);
            }
            return true;
        }

        public void Dispose()
        {
            Server.Stop();
        }
    }
}
