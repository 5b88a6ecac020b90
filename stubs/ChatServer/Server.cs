// Stand-in for the chat server that TESecurity (005_SolmeVik) logs in to; the real one can't be had here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using SolmeVik;

namespace ChatServer {
    /// <summary>
    /// Stand-in for the chat server that 005_SolmeVik's TESecurity logs in to (the real one can't be
    /// had here). It is the session layer only: TCP handshake, login, keep-alive, reconnect, the
    /// HTTP polling of HttpConnection, the cipher and the sequence numbers. Every decrypted client
    /// packet goes to OnPacketReceived (the one dispatch point); Send puts a payload into a user's
    /// session. Payloads in both directions start [TEID long][cmd short][params]: from a client
    /// the TEID is the sender's own user id, from the server it is the other party (0 for the
    /// server itself); see MakePayload. ImServer adds IMApp's commands through the hooks below.
    /// </summary>
    public class Server : IDisposable {
        public const int DefaultTcpPort = 12890;
        public const int DefaultHttpPort = 80;

        public delegate void PacketHandler(Session session, byte[] payload);
        /// <summary>Raised on a pool or connection thread for every client packet in sequence.</summary>
        public event PacketHandler PacketReceived;

        /// <summary>The TCP port; 0 before Start picks a free one.</summary>
        public int TcpPort { get; private set; }
        /// <summary>The HTTP port; 0 or less leaves HTTP off.</summary>
        public int HttpPort { get; private set; }
        /// <summary>The web server address named in the login reply (IMApp resolves it).</summary>
        public string WebServer = "127.0.0.1";
        /// <summary>How long a dropped TCP session may be resumed with the reconnect command 0x19.</summary>
        public TimeSpan ReconnectWindow = TimeSpan.FromSeconds(60);
        /// <summary>A TCP client silent this long (keep-alive comes every 30 s) or an HTTP client
        /// that stops polling this long is dropped.</summary>
        public TimeSpan IdleTimeout = TimeSpan.FromSeconds(90);
        /// <summary>While above 0, a busy server: logins are answered 50, to retry after that many seconds.</summary>
        public short DeferLoginsSeconds;
        /// <summary>Trace lines go here when set.</summary>
        public TextWriter Log;

        private class User {
            public int Id;
            public string Name;
            public string Password;
        }

        private readonly byte[] privateKey = new byte[128];
        private readonly byte[] publicKey = new byte[128];
        private readonly object sync = new object();
        private readonly Dictionary<string, User> users = new Dictionary<string, User>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<int, Session> sessions = new Dictionary<int, Session>();
        private readonly Dictionary<ushort, Session> byUdpPort = new Dictionary<ushort, Session>();
        private readonly Dictionary<int, Session> byHttpId = new Dictionary<int, Session>();
        private readonly List<Socket> sockets = new List<Socket>();
        private readonly Random random = new Random();
        private int nextUserId = 1000;
        private ushort nextUdpPort;
        private TcpListener listener;
        private HttpListener http;
        private Timer sweeper;
        private volatile bool running;

        /// <summary>
        /// keyFile holds the server's private key as one hex line; by default server.key in the
        /// application's base directory (beside ChatServer.exe, or the test output). Its public key is the line of net.dll shipped with it.
        /// </summary>
        public Server(int tcpPort, int httpPort, string keyFile = null) {
            TcpPort = tcpPort;
            HttpPort = httpPort;
            if (keyFile == null)
                keyFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.key");
            byte[] key = FromHex(File.ReadAllText(keyFile).Trim());
            if (key.Length != 128)
                throw new InvalidDataException("The server key must be 128 bytes: " + keyFile);
            Array.Copy(key, privateKey, 128);
            NativeDiffie.ComputeSendKey(publicKey, privateKey);
            nextUdpPort = (ushort)random.Next(1024, 65000);
        }

        public byte[] PublicKey { get { return (byte[])publicKey.Clone(); } }

        public void Start() {
            running = true;
            listener = new TcpListener(IPAddress.Loopback, TcpPort);
            listener.Start();
            TcpPort = ((IPEndPoint)listener.LocalEndpoint).Port;
            StartThread(AcceptLoop);
            if (HttpPort > 0) {
                http = new HttpListener();
                http.Prefixes.Add("http://127.0.0.1:" + HttpPort + "/");
                http.Start();
                StartThread(HttpLoop);
            }
            sweeper = new Timer(Sweep, null, 1000, 1000);
            Trace("Listening on 127.0.0.1: TCP {0}, HTTP {1}", TcpPort, HttpPort > 0 ? HttpPort.ToString() : "off");
        }

        public void Stop() {
            running = false;
            if (sweeper != null)
                sweeper.Dispose();
            try {
                if (listener != null)
                    listener.Stop();
            } catch (Exception) {
            }
            try {
                if (http != null)
                    http.Close();
            } catch (Exception) {
            }
            lock (sync) {
                foreach (Socket s in sockets) {
                    try {
                        s.Close();
                    } catch (Exception) {
                    }
                }
                sockets.Clear();
                sessions.Clear();
                byUdpPort.Clear();
                byHttpId.Clear();
            }
        }

        public void Dispose() {
            Stop();
        }

        #region Users
        /// <summary>Adds a user, or sets the password of one already there; returns its id.</summary>
        public int AddUser(string name, string password) {
            User u;
            bool added = false;
            lock (sync) {
                if (users.TryGetValue(name, out u)) {
                    u.Password = password;
                } else {
                    u = AddUserLocked(name, password);
                    added = true;
                }
            }
            if (added)
                OnUserAdded(u.Id, u.Name);
            return u.Id;
        }

        /// <summary>The user's id, or 0 for an unknown user.</summary>
        public int GetUserId(string name) {
            lock (sync) {
                User u;
                return users.TryGetValue(name, out u) ? u.Id : 0;
            }
        }

        /// <summary>For a layer on top: sets a new password when the old one is right.</summary>
        protected bool ChangePassword(string name, string oldPassword, string newPassword) {
            lock (sync) {
                User u;
                if (!users.TryGetValue(name, out u) || u.Password != oldPassword)
                    return false;
                u.Password = newPassword;
                return true;
            }
        }

        private User AddUserLocked(string name, string password) {
            User u = new User { Id = nextUserId++, Name = name.ToLowerInvariant(), Password = password };
            users[u.Name] = u;
            return u;
        }
        #endregion

        #region Sessions seen from outside
        /// <summary>True while the user has a session with a live TCP socket, or an HTTP session.</summary>
        public bool IsOnline(int userId) {
            lock (sync) {
                Session s;
                return sessions.TryGetValue(userId, out s) && (s.IsHttp || s.Socket != null);
            }
        }

        /// <summary>
        /// Builds a payload with the header used in both directions: [TEID long][cmd short][params].
        /// </summary>
        public static byte[] MakePayload(int teid, short cmd, byte[] args) {
            if (args == null)
                args = new byte[0];
            byte[] payload = new byte[6 + args.Length];
            PacketUtil pu = new PacketUtil(payload);
            pu.addLong(teid);
            pu.addInt(cmd);
            pu.addBA(args);
            return payload;
        }

        /// <summary>
        /// Sends a payload to the user's session as TESecurity.evPacketReceived hands it on; while a
        /// TCP session is dropped, or for HTTP until the next poll, it waits in the outbox. False
        /// when the user has no session.
        /// </summary>
        public bool Send(int userId, byte[] payload) {
            Session s = Find(userId);
            if (s == null)
                return false;
            lock (s.Lock) {
                s.Push(s.Seal(payload, s.OutSeq++));
            }
            return true;
        }

        /// <summary>For tests: sends a payload with a sequence number the client doesn't expect.</summary>
        public bool SendOutOfSequence(int userId, byte[] payload) {
            Session s = Find(userId);
            if (s == null)
                return false;
            lock (s.Lock) {
                s.Push(s.Seal(payload, s.OutSeq + 1000));
            }
            return true;
        }

        /// <summary>Closes the user's TCP socket from the server side; the session waits for a
        /// reconnect during ReconnectWindow.</summary>
        public bool Drop(int userId) {
            Session s = Find(userId);
            if (s == null || s.IsHttp)
                return false;
            lock (s.Lock) {
                s.Detach();
            }
            Trace("Dropped {0}", s.User);
            return true;
        }

        private Session Find(int userId) {
            lock (sync) {
                Session s;
                return sessions.TryGetValue(userId, out s) ? s : null;
            }
        }

        /// <summary>
        /// The dispatch point for every decrypted client packet. The default raises PacketReceived.
        /// </summary>
        protected virtual void OnPacketReceived(Session session, byte[] payload) {
            PacketHandler h = PacketReceived;
            if (h == null)
                return;
            try {
                h(session, payload);
            } catch (Exception e) {
                Trace("Packet handler failed: {0}", e);
            }
        }
        #endregion

        #region Hooks for a command layer
        // Except ReplacedNotice, none is called under the server's locks, so a layer may Send from them.

        /// <summary>A new user, from AddUser or a registration (login kind 1).</summary>
        protected virtual void OnUserAdded(int userId, string name) {
        }

        /// <summary>
        /// After a login reply LoginOk has been sent (TCP) or is ready for the client's poll
        /// (HTTP): what Send puts into the session now follows it. kind is regData's first byte
        /// (4, 5 or 1); regData is the decrypted registration data, zero-padded to 8.
        /// </summary>
        protected virtual void OnLoggedIn(Session session, byte kind, byte[] regData) {
        }

        /// <summary>
        /// A logged-in session is over for good: the TCP socket stayed down past ReconnectWindow,
        /// HTTP stopped polling for IdleTimeout, or a new login of the same user replaced it.
        /// </summary>
        protected virtual void OnSessionEnded(Session session) {
        }

        /// <summary>
        /// The payload sent to a session that a new login of the same user replaces, before it is
        /// closed (HTTP: handed out on its next poll); null sends nothing. Called under the server's
        /// lock: build the payload, no more.
        /// </summary>
        protected virtual byte[] ReplacedNotice(Session old) {
            return null;
        }
        #endregion

        #region Login
        /// <summary>
        /// Reads the login block (TESecurity.conexion_evConnected): [appVersion long][client public
        /// key 128][enc(udpPort short, user\0, password\0, padded to 8)][appID long][appLang long]
        /// [appHD\0][enc(regData padded to 8)]. Sets up and registers the session on success and
        /// returns the encrypted reply: LoginOk, or a refusal code that IMApp.Server_LoginCmd reads.
        /// </summary>
        private byte[] Login(Session session, byte[] block, int serverIP, int clientIP, out bool ok, out byte kind, out byte[] regData) {
            ok = false;
            kind = 0;
            regData = null;
            PacketUtil pu = new PacketUtil(block);
            pu.getLong();
            byte[] clientKey = pu.getBA(128);
            byte[] key = new byte[128];
            NativeDiffie.GetSecretKey(key, clientKey, privateKey);

            // Only decrypting 8 bytes at a time finds where the password's zero ends this block.
            List<byte> plain = new List<byte>();
            int pos = pu.getCursor();
            int zeros = 0;
            while (zeros < 2 && pos + 8 <= block.Length) {
                byte[] b = Session.Decrypt(block, pos, 8, key);
                for (int i = 0; i < 8; i++) {
                    if (plain.Count >= 2 && zeros < 2 && b[i] == 0)
                        zeros++;
                    plain.Add(b[i]);
                }
                pos += 8;
            }
            byte[] reply;
            if (zeros < 2) {
                Trace("Malformed login");
                reply = Refusal(255, "Malformed login");
                return Session.Encrypt(reply, reply.Length, key);
            }
            PacketUtil pp = new PacketUtil(plain.ToArray());
            ushort udpPort = (ushort)pp.getInt();
            string user = pp.getString();
            string password = pp.getString();
            pu.ptr = pos;
            pu.getLong();
            pu.getLong();
            pu.getString();
            int regLen = (block.Length - pu.getCursor()) / 8 * 8;
            regData = regLen > 0 ? Session.Decrypt(block, pu.getCursor(), regLen, key) : new byte[1];
            kind = regData[0];
            if (udpPort != session.UdpPort)
                Trace("Login of {0} names UDP port {1}, was given {2}", user, udpPort, session.UdpPort);

            User u = null;
            Session replaced = null;
            lock (sync) {
                users.TryGetValue(user, out u);
                switch (DeferLoginsSeconds > 0 ? (byte)50 : kind) {
                    case 50:
                        reply = new byte[3];
                        PacketUtil d = new PacketUtil(reply);
                        d.addByte(50);
                        d.addInt(DeferLoginsSeconds);
                        u = null;
                        break;
                    case 4:
                    case 5:
                        if (u == null || u.Password != password) {
                            reply = Refusal(11, "Wrong user name or password");
                            u = null;
                        } else {
                            reply = null;
                        }
                        break;
                    case 1:
                        if (u != null) {
                            reply = Refusal(40, "User name already taken");
                            u = null;
                        } else if (user == "" || password == "") {
                            reply = Refusal(41, "Invalid user name or password");
                        } else {
                            u = AddUserLocked(user, password);
                            reply = null;
                        }
                        break;
                    case 2:
                        reply = Refusal(10, "Password recovery sent");
                        u = null;
                        break;
                    default:
                        reply = Refusal(255, "Unknown login kind " + kind);
                        u = null;
                        break;
                }
                if (u != null) {
                    session.UserId = u.Id;
                    session.User = u.Name;
                    session.SetKey(key);
                    session.LoggedIn = true;
                    Session old;
                    if (sessions.TryGetValue(u.Id, out old) && old != session) {
                        byte[] notice = ReplacedNotice(old);
                        if (notice != null) {
                            lock (old.Lock) {
                                old.Push(old.Seal(notice, old.OutSeq++));
                            }
                        }
                        if (EndLocked(old, notice != null))
                            replaced = old;
                    }
                    sessions[u.Id] = session;
                    if (!session.IsHttp)
                        byUdpPort[session.UdpPort] = session;
                }
            }
            if (u == null) {
                Trace("Login of {0} (kind {1}) refused with {2}", user, kind, reply[0]);
                return Session.Encrypt(reply, reply.Length, key);
            }
            Trace("Login of {0} (kind {1}) ok, id {2}", user, kind, u.Id);
            if (kind == 1)
                OnUserAdded(u.Id, u.Name);
            if (replaced != null)
                OnSessionEnded(replaced);
            ok = true;
            byte[] loginOk = new byte[1000];
            PacketUtil po = new PacketUtil(loginOk);
            po.addByte(0);
            po.addLong(u.Id);
            po.addLong(serverIP);
            po.addInt((short)TcpPort);
            po.addInt((short)HttpPort);
            po.addLong(clientIP);
            po.addString(WebServer);
            return Session.Encrypt(loginOk, po.getCursor(), key);
        }

        /// <summary>[code][text\0]: IMApp reads 10, 11, 40, 41 and 255 with their text at offset 1.</summary>
        private static byte[] Refusal(byte code, string text) {
            byte[] r = new byte[2 + text.Length];
            PacketUtil pu = new PacketUtil(r);
            pu.addByte(code);
            pu.addString(text);
            return r;
        }

        /// <summary>
        /// True when the session was logged in. keepHttp leaves an HTTP session findable, so that
        /// its next poll gets what waits in its outbox (the ReplacedNotice) once.
        /// </summary>
        private bool EndLocked(Session s, bool keepHttp = false) {
            Session x;
            if (sessions.TryGetValue(s.UserId, out x) && x == s)
                sessions.Remove(s.UserId);
            if (byUdpPort.TryGetValue(s.UdpPort, out x) && x == s)
                byUdpPort.Remove(s.UdpPort);
            if (s.IsHttp && !keepHttp)
                byHttpId.Remove(s.HttpId);
            lock (s.Lock) {
                bool was = s.LoggedIn;
                s.Detach();
                s.LoggedIn = false;
                return was;
            }
        }

        private ushort NewUdpPort() {
            lock (sync) {
                do {
                    nextUdpPort++;
                    if (nextUdpPort < 1024)
                        nextUdpPort = 1024;
                } while (byUdpPort.ContainsKey(nextUdpPort));
                return nextUdpPort;
            }
        }

        /// <summary>Handles a client packet; false when it was out of sequence.</summary>
        private bool Receive(Session s, byte[] packet) {
            byte[] data;
            string error;
            bool ok;
            lock (s.Lock) {
                ok = s.Open(packet, out data, out error);
                s.LastSeen = DateTime.UtcNow;
            }
            if (error != null)
                Trace("{0}: {1}", s.User, error);
            if (data != null)
                OnPacketReceived(s, data);
            return ok;
        }

        private void Sweep(object state) {
            DateTime now = DateTime.UtcNow;
            List<Session> gone = new List<Session>();
            lock (sync) {
                List<Session> ended = new List<Session>();
                foreach (Session s in sessions.Values) {
                    if (s.IsHttp ? now - s.LastSeen > IdleTimeout : s.Socket == null && now - s.DetachedAt > ReconnectWindow)
                        ended.Add(s);
                }
                foreach (Session s in byHttpId.Values) {
                    if (!s.LoggedIn && now - s.LastSeen > IdleTimeout)
                        ended.Add(s);
                }
                foreach (Session s in ended) {
                    Trace("Session of {0} ended", s.User);
                    if (EndLocked(s))
                        gone.Add(s);
                }
            }
            foreach (Session s in gone)
                OnSessionEnded(s);
        }
        #endregion

        #region TCP
        private void AcceptLoop() {
            while (running) {
                Socket s;
                try {
                    s = listener.AcceptSocket();
                } catch (Exception) {
                    return;
                }
                lock (sync) {
                    sockets.Add(s);
                }
                StartThread(() => Serve(s));
            }
        }

        /// <summary>
        /// Client frames are [length short][cmd][data], the length counting cmd and data, or a bare
        /// 0xFFFF keep-alive. Commands: 0 handshake, 0x01 login, 0x64 packet, 0x19 reconnect.
        /// </summary>
        private void Serve(Socket s) {
            Session session = null;
            s.ReceiveTimeout = (int)IdleTimeout.TotalMilliseconds;
            try {
                while (running) {
                    byte[] head = ReadExact(s, 2);
                    if (head == null)
                        break;
                    int len = head[0] | (head[1] << 8);
                    if (len == 0xFFFF)
                        continue;
                    if (len == 0)
                        break;
                    byte[] body = ReadExact(s, len);
                    if (body == null)
                        break;
                    byte[] data = new byte[len - 1];
                    Array.Copy(body, 1, data, 0, len - 1);
                    if (body[0] == 0x00) {
                        // The 4-byte reply carries the UDP port in bytes 2 and 3.
                        session = new Session { UdpPort = NewUdpPort() };
                        byte[] reply = new byte[4];
                        PacketUtil pu = new PacketUtil(reply);
                        pu.addInt(2);
                        pu.addInt((short)session.UdpPort);
                        s.Send(reply);
                    } else if (body[0] == 0x01 && session != null && !session.LoggedIn) {
                        if (!TcpLogin(s, session, data))
                            break;
                    } else if (body[0] == 0x64 && session != null && session.LoggedIn) {
                        if (!Receive(session, data))
                            break;
                    } else if (body[0] == 0x19 && session == null && data.Length >= 2) {
                        session = Resume(s, (ushort)(data[0] | (data[1] << 8)));
                        if (session == null)
                            break;
                    } else {
                        Trace("Unexpected command {0}", body[0]);
                    }
                }
            } catch (Exception e) {
                if (running && (session == null || session.Socket == s))
                    Trace("Connection ended: {0}", e.Message);
            }
            if (session != null) {
                lock (session.Lock) {
                    if (session.Socket == s) {
                        session.Detach();
                        Trace("{0} disconnected", session.User);
                    }
                }
            }
            lock (sync) {
                sockets.Remove(s);
            }
            try {
                s.Close();
            } catch (Exception) {
            }
        }

        /// <summary>
        /// [server ip long][backup address\0][5001][5002][9210][login block] (C2SConnection.sendLogin).
        /// </summary>
        private bool TcpLogin(Socket s, Session session, byte[] data) {
            PacketUtil pu = new PacketUtil(data);
            pu.getLong();
            pu.getString();
            pu.getInt();
            pu.getInt();
            pu.getInt();
            bool ok;
            byte kind;
            byte[] regData;
            byte[] reply = Login(session, pu.getBA(), IPOf(s.LocalEndPoint), IPOf(s.RemoteEndPoint), out ok, out kind, out regData);
            lock (session.Lock) {
                // The socket is the session's before the reply goes, so the user is online as soon
                // as the client sees LoginOk; packets sent to it since it was registered went to
                // the outbox and follow the reply.
                if (ok)
                    session.Socket = s;
                s.Send(Session.Frame(reply));
                session.Flush();
            }
            if (ok)
                OnLoggedIn(session, kind, regData);
            return ok;
        }

        /// <summary>
        /// Reconnect [0x19][udp port]: answered [1][0x1A] and the outbox sent when the session with
        /// that UDP port is still there, else [1][0x1B], on which the client gives up.
        /// </summary>
        private Session Resume(Socket s, ushort udpPort) {
            Session session;
            lock (sync) {
                byUdpPort.TryGetValue(udpPort, out session);
            }
            if (session != null) {
                lock (session.Lock) {
                    if (session.LoggedIn && (session.Socket != null || DateTime.UtcNow - session.DetachedAt <= ReconnectWindow)) {
                        session.Detach();
                        session.Socket = s;
                        s.Send(new byte[] { 1, 0, 0x1A });
                        session.Flush();
                        Trace("{0} reconnected", session.User);
                        return session;
                    }
                }
            }
            Trace("Reconnect with unknown UDP port {0} refused", udpPort);
            s.Send(new byte[] { 1, 0, 0x1B });
            return null;
        }

        private static byte[] ReadExact(Socket s, int n) {
            byte[] buf = new byte[n];
            int got = 0;
            while (got < n) {
                int r = s.Receive(buf, got, n - got, SocketFlags.None);
                if (r == 0)
                    return null;
                got += r;
            }
            return buf;
        }
        #endregion

        #region HTTP
        private void HttpLoop() {
            while (running) {
                HttpListenerContext ctx;
                try {
                    ctx = http.GetContext();
                } catch (Exception) {
                    return;
                }
                ThreadPool.QueueUserWorkItem(_ => ServeHttp(ctx));
            }
        }

        /// <summary>
        /// The body is "data=NNN:base64\r \n", sent without form encoding, so it is read as it is;
        /// the answer is the base64 of the reply bytes.
        /// </summary>
        /// <summary>A request that is not the chat's polling; true when it was answered.</summary>
        protected virtual bool OnWebRequest(HttpListenerContext ctx) {
            return false;
        }

        private void ServeHttp(HttpListenerContext ctx) {
            try {
                if (OnWebRequest(ctx))
                    return;
                string body;
                using (StreamReader r = new StreamReader(ctx.Request.InputStream, Encoding.ASCII))
                    body = r.ReadToEnd();
                int at = body.IndexOf("data=");
                int colon = body.IndexOf(':', at + 5);
                int cmd = int.Parse(body.Substring(at + 5, colon - at - 5));
                byte[] data = Convert.FromBase64String(body.Substring(colon + 1).Trim());
                Trace("HTTP {0:000}, {1} bytes", cmd, data.Length);
                byte[] reply = HttpCommand(cmd, data, IPOf(ctx.Request.LocalEndPoint), IPOf(ctx.Request.RemoteEndPoint));
                byte[] text = Encoding.ASCII.GetBytes(Convert.ToBase64String(reply));
                ctx.Response.ContentType = "text/plain";
                ctx.Response.ContentLength64 = text.Length;
                ctx.Response.OutputStream.Write(text, 0, text.Length);
            } catch (Exception e) {
                Trace("HTTP request failed: {0}", e.Message);
                ctx.Response.StatusCode = 400;
            }
            try {
                ctx.Response.Close();
            } catch (Exception) {
            }
        }

        /// <summary>
        /// 000 -> [1][session id long][udp port short]; 001 [id][server ip long][backup\0][login
        /// block] -> [1]; 002 [id] -> [1][login reply]; 100 [id][count short]([length short][packet])
        /// -> 1 one packet [1][packet], several or none [100][count byte][count short]([length short]
        /// [packet]); 0 for an unknown session (the client takes it as a lost connection).
        /// </summary>
        private byte[] HttpCommand(int cmd, byte[] data, int serverIP, int clientIP) {
            if (cmd == 0) {
                Session created = new Session { UdpPort = NewUdpPort() };
                lock (sync) {
                    do {
                        created.HttpId = random.Next(1, int.MaxValue);
                    } while (byHttpId.ContainsKey(created.HttpId));
                    byHttpId[created.HttpId] = created;
                }
                byte[] r = new byte[7];
                PacketUtil pr = new PacketUtil(r);
                pr.addByte(1);
                pr.addLong(created.HttpId);
                pr.addInt((short)created.UdpPort);
                return r;
            }
            PacketUtil pu = new PacketUtil(data);
            int id = pu.getLong();
            Session s;
            lock (sync) {
                byHttpId.TryGetValue(id, out s);
            }
            if (s == null)
                return new byte[] { 0 };
            s.LastSeen = DateTime.UtcNow;
            switch (cmd) {
                case 1:
                    if (s.LoginReply != null)
                        return new byte[] { 0 };
                    pu.getLong();
                    pu.getString();
                    bool ok;
                    byte kind;
                    byte[] regData;
                    byte[] loginReply = Login(s, pu.getBA(), serverIP, clientIP, out ok, out kind, out regData);
                    lock (s.Lock) {
                        s.LoginReply = loginReply;
                    }
                    if (ok)
                        OnLoggedIn(s, kind, regData);
                    return new byte[] { 1 };
                case 2:
                    byte[] answer;
                    lock (s.Lock) {
                        if (s.LoginReply == null)
                            return new byte[] { 0 };
                        answer = new byte[1 + s.LoginReply.Length];
                        answer[0] = 1;
                        s.LoginReply.CopyTo(answer, 1);
                    }
                    if (!s.LoggedIn) {
                        lock (sync) {
                            byHttpId.Remove(id);
                        }
                    }
                    return answer;
                case 100:
                    if (!s.LoggedIn) {
                        // A session replaced by a new login gets its ReplacedNotice, then no more.
                        if (s.Key == null || s.Outbox.Count == 0)
                            return new byte[] { 0 };
                        lock (sync) {
                            byHttpId.Remove(id);
                        }
                        return HttpPending(s);
                    }
                    int count = pu.getInt();
                    for (int i = 0; i < count; i++) {
                        int len = pu.getInt();
                        Receive(s, pu.getBA(len));
                    }
                    return HttpPending(s);
                default:
                    Trace("Unknown HTTP command {0}", cmd);
                    return new byte[] { 0 };
            }
        }

        private byte[] HttpPending(Session s) {
            List<byte[]> packets = new List<byte[]>();
            lock (s.Lock) {
                while (s.Outbox.Count > 0)
                    packets.Add(s.Outbox.Dequeue());
            }
            if (packets.Count == 1) {
                byte[] one = new byte[1 + packets[0].Length];
                one[0] = 1;
                packets[0].CopyTo(one, 1);
                return one;
            }
            int size = 4;
            foreach (byte[] p in packets)
                size += 2 + p.Length;
            byte[] r = new byte[size];
            PacketUtil pu = new PacketUtil(r);
            pu.addByte(100);
            pu.addByte((byte)packets.Count);
            pu.addInt((short)packets.Count);
            foreach (byte[] p in packets) {
                pu.addInt((short)p.Length);
                pu.addBA(p);
            }
            return r;
        }
        #endregion

        private static int IPOf(EndPoint ep) {
            IPEndPoint ip = ep as IPEndPoint;
            return ip == null ? 0 : AuxUtils.String2IP(ip.Address.ToString());
        }

        private static byte[] FromHex(string hex) {
            byte[] b = new byte[hex.Length / 2];
            for (int i = 0; i < b.Length; i++)
                b[i] = Convert.ToByte(hex.Substring(2 * i, 2), 16);
            return b;
        }

        private static void StartThread(ThreadStart start) {
            Thread t = new Thread(start);
            t.IsBackground = true;
            t.Start();
        }

        protected void Trace(string format, params object[] args) {
            TextWriter log = Log;
            if (log == null)
                return;
            lock (log) {
                log.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff ") + string.Format(format, args));
                log.Flush();
            }
        }
    }
}
