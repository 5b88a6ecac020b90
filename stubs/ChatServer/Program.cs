// Stand-in for the chat server that TESecurity (005_SolmeVik) logs in to; the real one can't be had here.
using System;
using System.Threading;

namespace ChatServer {
    /// <summary>
    /// mono ChatServer.exe [--port N] [--http-port N] [--user name:password]... [--web-server address]
    /// TCP on 127.0.0.1:12890 and HTTP on 127.0.0.1:80 by default; --http-port 0 leaves HTTP off.
    /// Run it from its output directory, or anywhere: server.key is read from beside the exe. The
    /// clients need net.dll (beside the exe) in their current directory. Ctrl+C stops it.
    /// </summary>
    static class Program {
        static int Main(string[] args) {
            int port = Server.DefaultTcpPort;
            int httpPort = Server.DefaultHttpPort;
            string webServer = null;
            var users = new System.Collections.Generic.List<string>();
            for (int i = 0; i < args.Length; i++) {
                string value = i + 1 < args.Length ? args[i + 1] : null;
                if (args[i] == "--port" && value != null) {
                    port = int.Parse(value);
                } else if (args[i] == "--http-port" && value != null) {
                    httpPort = int.Parse(value);
                } else if (args[i] == "--user" && value != null && value.Contains(":")) {
                    users.Add(value);
                } else if (args[i] == "--web-server" && value != null) {
                    webServer = value;
                } else {
                    Console.Error.WriteLine("Usage: ChatServer.exe [--port N] [--http-port N] [--user name:password]... [--web-server address]");
                    return 2;
                }
                i++;
            }

            ImServer server = new ImServer(port, httpPort);
            server.Log = Console.Out;
            if (webServer != null)
                server.WebServer = webServer;
            foreach (string u in users) {
                int colon = u.IndexOf(':');
                int id = server.AddUser(u.Substring(0, colon), u.Substring(colon + 1));
                Console.WriteLine("User {0} has id {1}", u.Substring(0, colon), id);
            }
            ManualResetEvent stop = new ManualResetEvent(false);
            Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
            server.Start();
            stop.WaitOne();
            server.Stop();
            return 0;
        }
    }
}
