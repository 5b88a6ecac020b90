// Stand-in for NewMultiFT, the file-transfer component NorviTro drives (outside code that can't be had here).
// Only the members NorviTro calls.
//
// It moves the file directly over TCP: the receiving side listens and the sending side connects to
// remoteIP:port. The tunnel server given to Init (tunnelIP:tunnelPort) is not used: there is no
// relayed transfer, so both peers must reach each other directly.
//
// Listener sharing: every CFTMgr in a process may Init with the same local address and port (NorviTro
// uses 9213 for each IMApp), so nothing is bound at Init. RcvFile registers the transfer under its
// tunnel id with the one listener of the process for (local address from Init, port), starting it on
// first use; the listener stops as soon as no transfer waits on it.
//
// Wire format (sender -> receiver, after connecting):
//   "NMFT" | tunnel id length (2 bytes, big-endian) | tunnel id (UTF-8) | hello (16 bytes)
//   then AES-CTR ciphertext of: file length (8 bytes, big-endian) | file bytes
//   then HMAC-SHA256 of that ciphertext (32 bytes).
// The receiver answers one byte (0x06) once the file is written and closed, and the sender then ends.
// "hello" is an HMAC of the tunnel id under the transfer's key: the listener hands the connection to
// the waiting transfer whose tunnel id and key both match, so strangers are turned away before any
// file is created and two transfers with the same tunnel id can't be confused.
// Cipher: AES in counter mode with the transfer's key (16, 24 or 32 bytes are used as they are; any
// other length is hashed with SHA-256 down to 16 bytes). The 8-byte nonce is derived from the key
// and the tunnel id; each key is random and used for one transfer, so it never repeats.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace NewMultiFT {
    public interface _CFTMgr {
        void Init(string localIP, short localPort, string tunnelIP, short tunnelPort, short maxTransfers);
        byte[] GetRandomKey();
        CFileTransfer SendFile(string path, string remoteIP, short port, string tunnelID, Array key);
        CFileTransfer RcvFile(string path, int size, string remoteIP, short port, string tunnelID, Array key);
    }

    public delegate void DoneEventHandler();

    public class CFTMgr : _CFTMgr {
        private static readonly RandomNumberGenerator rng = RandomNumberGenerator.Create();

        private readonly object sync = new object();
        private string localIP;
        // At most maxTransfers files are sent at once by this manager; further sends wait their turn.
        private SemaphoreSlim sendSlots;

        // localPort, tunnelIP and tunnelPort are accepted and ignored: the receiving port comes with each
        // RcvFile, and the tunnel is not used (direct transfer only).
        public void Init(string localIP, short localPort, string tunnelIP, short tunnelPort, short maxTransfers) {
            lock (sync) {
                this.localIP = localIP;
                sendSlots = maxTransfers > 0 ? new SemaphoreSlim(maxTransfers, maxTransfers) : null;
            }
        }

        public byte[] GetRandomKey() {
            byte[] key = new byte[16];
            lock (rng) rng.GetBytes(key);
            return key;
        }

        // Starts sending on a background thread and returns at once. Never throws: a transfer that can't
        // start or fails ends without Done.
        public CFileTransfer SendFile(string path, string remoteIP, short port, string tunnelID, Array key) {
            SemaphoreSlim slots;
            lock (sync) slots = sendSlots;
            CFileTransfer t = new CFileTransfer();
            t.StartSend(path, remoteIP, (ushort)port, tunnelID, key, slots);
            return t;
        }

        // Registers the transfer with the shared listener on (Init's localIP, port) and returns at once.
        // remoteIP (the sender's address) isn't checked: the key proves the sender. Never throws.
        public CFileTransfer RcvFile(string path, int size, string remoteIP, short port, string tunnelID, Array key) {
            string bindIP;
            lock (sync) bindIP = localIP;
            CFileTransfer t = new CFileTransfer();
            t.StartReceive(path, size, bindIP, (ushort)port, tunnelID, key);
            return t;
        }
    }

    public class CFileTransfer {
        private const int Idle = 0, Running = 1, Completed = 2, Ended = 3;
        private const int ChunkSize = 64 * 1024;
        private const int ConnectTimeoutMs = 15000;
        private const int DataTimeoutMs = 60000;
        private const int LingerMs = 5000;
        internal const byte Ack = 0x06;

        public event DoneEventHandler Done;

        private volatile int progress;
        private int state = Idle;
        private readonly object gate = new object();
        private Socket socket;
        private readonly CancellationTokenSource cancel = new CancellationTokenSource();
        private SynchronizationContext context;
        private string path;
        private long size;
        private TransferKeys keys;

        internal string TunnelID;
        internal byte[] Hello;
        // The listener this transfer waits on; read and written only under Listener's lock.
        internal Listener WaitingOn;

        // Percentage of the file sent or received, 0 to 100.
        public int Progress {
            get { return progress; }
        }

        // Closes the connection, or unregisters a transfer still waiting for one; no Done follows.
        // Does nothing once the transfer has completed or ended.
        public void Cancel() {
            if (Interlocked.CompareExchange(ref state, Ended, Running) != Running) return;
            Stop();
        }

        internal void StartSend(string path, string remoteIP, int port, string tunnelID, Array key, SemaphoreSlim slots) {
            if (!Begin(path, tunnelID, key)) return;
            try {
                IPAddress address;
                if (remoteIP == null || !IPAddress.TryParse(remoteIP.Trim(), out address))
                    throw new ArgumentException("remote address is not an IP address: " + remoteIP);
                if (port == 0) throw new ArgumentException("port 0");
                Thread th = new Thread(() => RunSend(address, port, slots));
                th.IsBackground = true;
                th.Name = "NewMultiFT send";
                th.Start();
            } catch (Exception ex) {
                Fail(ex);
            }
        }

        internal void StartReceive(string path, int size, string bindIP, int port, string tunnelID, Array key) {
            if (!Begin(path, tunnelID, key)) return;
            try {
                if (size < 0) throw new ArgumentException("negative size");
                if (port == 0) throw new ArgumentException("port 0");
                this.size = size;
                IPAddress address;
                if (string.IsNullOrEmpty(bindIP)) address = IPAddress.Any;
                else if (!IPAddress.TryParse(bindIP.Trim(), out address))
                    throw new ArgumentException("local address is not an IP address: " + bindIP);
                Listener.Register(this, address, port);
            } catch (Exception ex) {
                Fail(ex);
            }
        }

        private bool Begin(string path, string tunnelID, Array key) {
            state = Running;
            context = SynchronizationContext.Current;
            try {
                if (string.IsNullOrEmpty(path)) throw new ArgumentException("no path");
                this.path = Path.GetFullPath(path);
                TunnelID = tunnelID ?? "";
                keys = new TransferKeys(key, TunnelID);
                Hello = keys.Hello;
                return true;
            } catch (Exception ex) {
                Fail(ex);
                return false;
            }
        }

        // Called by the listener's thread with a connection whose hello matched this transfer.
        internal void RunReceive(Socket s, NetworkStream ns) {
            FileStream fs = null;
            bool created = false, completed = false, senderClosed = false;
            try {
                if (!Attach(s)) return;
                s.ReceiveTimeout = DataTimeoutMs;
                s.SendTimeout = DataTimeoutMs;
                using (CtrCipher cipher = new CtrCipher(keys))
                using (HMACSHA256 mac = new HMACSHA256(keys.MacKey)) {
                    byte[] header = Wire.ReadExactly(ns, 8);
                    mac.TransformBlock(header, 0, 8, null, 0);
                    cipher.Apply(header, 0, 8);
                    long length = Wire.GetInt64(header, 0);
                    if (length != size)
                        throw new InvalidDataException("sender's file has " + length + " bytes, " + size + " expected");

                    fs = new FileStream(path, FileMode.Create, FileAccess.Write, FileShare.None);
                    created = true;
                    byte[] buf = new byte[ChunkSize];
                    long got = 0;
                    while (got < size) {
                        int n = ns.Read(buf, 0, (int)Math.Min(buf.Length, size - got));
                        if (n <= 0) throw new EndOfStreamException("connection ended after " + got + " of " + size + " bytes");
                        mac.TransformBlock(buf, 0, n, null, 0);
                        cipher.Apply(buf, 0, n);
                        fs.Write(buf, 0, n);
                        got += n;
                        SetProgress(got, size);
                    }
                    mac.TransformFinalBlock(new byte[0], 0, 0);
                    byte[] tag = Wire.ReadExactly(ns, 32);
                    if (!Wire.SameBytes(tag, mac.Hash)) throw new InvalidDataException("integrity check failed");
                    fs.Dispose();
                    fs = null;

                    if (Interlocked.CompareExchange(ref state, Completed, Running) != Running) return;
                    completed = true;
                    progress = 100;
                    try {
                        ns.WriteByte(Ack);
                    } catch (Exception) {
                        // The file is here; the sender just won't hear it.
                    }
                    RaiseDone();
                    // Let the sender close first, so the listening port isn't left in TIME_WAIT.
                    try {
                        s.ReceiveTimeout = LingerMs;
                        senderClosed = ns.Read(buf, 0, 1) == 0;
                    } catch (Exception) {
                    }
                }
            } catch (Exception ex) {
                Fail(ex);
            } finally {
                if (fs != null) Wire.Quietly(fs.Dispose);
                if (created && !completed) Wire.Quietly(() => File.Delete(path));
                if (!senderClosed) Wire.Abort(s);
                Wire.Quietly(ns.Close);
            }
        }

        private void RunSend(IPAddress address, int port, SemaphoreSlim slots) {
            bool slot = false;
            FileStream fs = null;
            Socket s = null;
            NetworkStream ns = null;
            try {
                if (slots != null) {
                    slots.Wait(cancel.Token);
                    slot = true;
                }
                fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
                long length = fs.Length;

                s = new Socket(address.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
                if (!Attach(s)) return;
                IAsyncResult ar = s.BeginConnect(address, port, null, null);
                if (!ar.AsyncWaitHandle.WaitOne(ConnectTimeoutMs)) throw new TimeoutException("connect to " + address + ":" + port + " timed out");
                s.EndConnect(ar);
                s.ReceiveTimeout = DataTimeoutMs;
                s.SendTimeout = DataTimeoutMs;
                ns = new NetworkStream(s, false);

                byte[] id = Encoding.UTF8.GetBytes(TunnelID);
                if (id.Length > Listener.MaxTunnelIdBytes) throw new ArgumentException("tunnel id too long");
                byte[] hello = new byte[6 + id.Length + Hello.Length];
                Buffer.BlockCopy(Wire.Magic, 0, hello, 0, 4);
                hello[4] = (byte)(id.Length >> 8);
                hello[5] = (byte)id.Length;
                Buffer.BlockCopy(id, 0, hello, 6, id.Length);
                Buffer.BlockCopy(Hello, 0, hello, 6 + id.Length, Hello.Length);
                ns.Write(hello, 0, hello.Length);

                using (CtrCipher cipher = new CtrCipher(keys))
                using (HMACSHA256 mac = new HMACSHA256(keys.MacKey)) {
                    byte[] header = new byte[8];
                    Wire.PutInt64(header, 0, length);
                    cipher.Apply(header, 0, 8);
                    mac.TransformBlock(header, 0, 8, null, 0);
                    ns.Write(header, 0, 8);

                    byte[] buf = new byte[ChunkSize];
                    long sent = 0;
                    while (sent < length) {
                        int n = fs.Read(buf, 0, (int)Math.Min(buf.Length, length - sent));
                        if (n <= 0) throw new EndOfStreamException("file shrank while being sent");
                        cipher.Apply(buf, 0, n);
                        mac.TransformBlock(buf, 0, n, null, 0);
                        ns.Write(buf, 0, n);
                        sent += n;
                        SetProgress(sent, length);
                    }
                    mac.TransformFinalBlock(new byte[0], 0, 0);
                    ns.Write(mac.Hash, 0, 32);
                }
                fs.Dispose();
                fs = null;
                progress = 100;

                int ack = ns.ReadByte();
                if (ack != Ack) throw new IOException("the receiver did not confirm the file");
                if (Interlocked.CompareExchange(ref state, Completed, Running) == Running) RaiseDone();
            } catch (Exception ex) {
                Fail(ex);
            } finally {
                if (slot) Wire.Quietly(() => slots.Release());
                if (fs != null) Wire.Quietly(fs.Dispose);
                if (ns != null) Wire.Quietly(ns.Close);
                if (s != null) Wire.Quietly(s.Close);
            }
        }

        // Keeps the socket so Cancel can close it; false (and the socket closed) if already cancelled.
        private bool Attach(Socket s) {
            lock (gate) {
                if (state == Running) {
                    socket = s;
                    return true;
                }
            }
            Wire.Abort(s);
            return false;
        }

        private void Fail(Exception ex) {
            if (Interlocked.CompareExchange(ref state, Ended, Running) != Running) return;
            Trace.TraceWarning("NewMultiFT: transfer {0} ended: {1}", TunnelID, ex.Message);
            Stop();
        }

        // Called once, by whoever moved the state to Ended.
        private void Stop() {
            Listener.Unregister(this);
            Socket s;
            lock (gate) s = socket;
            if (s != null) Wire.Abort(s);
            Wire.Quietly(cancel.Cancel);
        }

        // Ends a transfer whose listener broke before a connection came.
        internal void ListenerFailed(Exception ex) {
            Fail(ex);
        }

        private void SetProgress(long done, long total) {
            progress = total <= 0 ? 100 : (int)(done * 100 / total);
        }

        // On the caller's SynchronizationContext when RcvFile/SendFile was called on one (as a UI
        // thread's COM component would), otherwise on the transfer's own thread.
        private void RaiseDone() {
            SynchronizationContext ctx = context;
            if (ctx != null) {
                try {
                    ctx.Post(_ => InvokeDone(), null);
                    return;
                } catch (Exception ex) {
                    Trace.TraceWarning("NewMultiFT: can't post Done, raising it here: {0}", ex.Message);
                }
            }
            InvokeDone();
        }

        private void InvokeDone() {
            DoneEventHandler handler = Done;
            if (handler == null) return;
            try {
                handler();
            } catch (Exception ex) {
                Trace.TraceError("NewMultiFT: Done handler threw: {0}", ex);
            }
        }
    }

    // One per (address, port) in the process, shared by every CFTMgr; holds the transfers waiting
    // for their sender.
    internal sealed class Listener {
        internal const int MaxTunnelIdBytes = 4096;
        private const int HelloTimeoutMs = 30000;

        private static readonly object Gate = new object();
        private static readonly Dictionary<string, Listener> All = new Dictionary<string, Listener>();

        private readonly string name;
        private readonly TcpListener tcp;
        private readonly Dictionary<string, List<CFileTransfer>> waiting = new Dictionary<string, List<CFileTransfer>>();
        private int count;
        private bool stopped;

        private Listener(string name, IPEndPoint endPoint) {
            this.name = name;
            // No ReuseAddress: under Mono it also sets SO_REUSEPORT, which would let another process
            // listen on the same port and take some of the connections. The port is kept out of
            // TIME_WAIT instead: a connection accepted here is closed only after the sender has
            // closed its side, or else abortively (RST).
            tcp = new TcpListener(endPoint);
            try {
                tcp.Start();
            } catch (Exception) {
                Wire.Quietly(tcp.Stop);
                throw;
            }
            Thread th = new Thread(AcceptLoop);
            th.IsBackground = true;
            th.Name = "NewMultiFT listener " + name;
            th.Start();
        }

        // Throws if the listener can't be started (e.g. the port is taken by another process).
        internal static void Register(CFileTransfer t, IPAddress address, int port) {
            IPEndPoint endPoint = new IPEndPoint(address, port);
            string name = endPoint.ToString();
            lock (Gate) {
                Listener l;
                if (!All.TryGetValue(name, out l)) {
                    l = new Listener(name, endPoint);
                    All.Add(name, l);
                }
                List<CFileTransfer> list;
                if (!l.waiting.TryGetValue(t.TunnelID, out list)) {
                    list = new List<CFileTransfer>();
                    l.waiting.Add(t.TunnelID, list);
                }
                list.Add(t);
                l.count++;
                t.WaitingOn = l;
            }
        }

        internal static void Unregister(CFileTransfer t) {
            lock (Gate) {
                Listener l = t.WaitingOn;
                if (l == null) return;
                t.WaitingOn = null;
                List<CFileTransfer> list;
                if (l.waiting.TryGetValue(t.TunnelID, out list) && list.Remove(t)) {
                    if (list.Count == 0) l.waiting.Remove(t.TunnelID);
                    l.count--;
                }
                if (l.count == 0) l.StopLocked();
            }
        }

        private void StopLocked() {
            if (stopped) return;
            stopped = true;
            Listener current;
            if (All.TryGetValue(name, out current) && current == this) All.Remove(name);
            Wire.Quietly(tcp.Stop);
        }

        private void AcceptLoop() {
            while (true) {
                Socket s;
                try {
                    s = tcp.AcceptSocket();
                } catch (Exception ex) {
                    List<CFileTransfer> orphans = new List<CFileTransfer>();
                    lock (Gate) {
                        if (stopped) return;
                        foreach (List<CFileTransfer> list in waiting.Values) orphans.AddRange(list);
                        foreach (CFileTransfer t in orphans) t.WaitingOn = null;
                        waiting.Clear();
                        count = 0;
                        StopLocked();
                    }
                    foreach (CFileTransfer t in orphans) t.ListenerFailed(ex);
                    return;
                }
                try {
                    Thread th = new Thread(() => Handle(s));
                    th.IsBackground = true;
                    th.Name = "NewMultiFT receive";
                    th.Start();
                } catch (Exception) {
                    Wire.Quietly(s.Close);
                }
            }
        }

        // Reads the hello and hands the connection to the waiting transfer it names.
        private void Handle(Socket s) {
            NetworkStream ns = null;
            try {
                s.ReceiveTimeout = HelloTimeoutMs;
                ns = new NetworkStream(s, true);
                byte[] head = Wire.ReadExactly(ns, 6);
                for (int i = 0; i < 4; i++)
                    if (head[i] != Wire.Magic[i]) throw new InvalidDataException("not a NewMultiFT connection");
                int idLength = (head[4] << 8) | head[5];
                if (idLength > MaxTunnelIdBytes) throw new InvalidDataException("tunnel id too long");
                string id = Encoding.UTF8.GetString(Wire.ReadExactly(ns, idLength));
                byte[] hello = Wire.ReadExactly(ns, TransferKeys.HelloLength);

                CFileTransfer match = null;
                lock (Gate) {
                    List<CFileTransfer> list;
                    if (waiting.TryGetValue(id, out list)) {
                        match = list.Find(t => Wire.SameBytes(t.Hello, hello));
                        if (match != null) {
                            list.Remove(match);
                            if (list.Count == 0) waiting.Remove(id);
                            match.WaitingOn = null;
                            count--;
                            if (count == 0) StopLocked();
                        }
                    }
                }
                if (match == null) throw new InvalidDataException("no transfer waits for tunnel " + id);
                match.RunReceive(s, ns);
            } catch (Exception) {
                Wire.Abort(s);
                if (ns != null) Wire.Quietly(ns.Close);
            }
        }
    }

    // The keys of one transfer, all derived from the key NorviTro passes and the tunnel id.
    internal sealed class TransferKeys {
        internal const int HelloLength = 16;
        internal readonly byte[] AesKey;
        internal readonly byte[] MacKey;
        internal readonly byte[] Nonce;
        internal readonly byte[] Hello;

        internal TransferKeys(Array key, string tunnelID) {
            byte[] raw = ToBytes(key);
            if (raw.Length == 16 || raw.Length == 24 || raw.Length == 32) {
                AesKey = raw;
            } else {
                AesKey = new byte[16];
                using (SHA256 sha = SHA256.Create()) Buffer.BlockCopy(sha.ComputeHash(raw), 0, AesKey, 0, 16);
            }
            using (HMACSHA256 h = new HMACSHA256(AesKey)) {
                MacKey = h.ComputeHash(Encoding.UTF8.GetBytes("NewMultiFT mac"));
                Nonce = new byte[8];
                Buffer.BlockCopy(h.ComputeHash(Encoding.UTF8.GetBytes("NewMultiFT nonce " + tunnelID)), 0, Nonce, 0, 8);
            }
            using (HMACSHA256 h = new HMACSHA256(MacKey)) {
                Hello = new byte[HelloLength];
                Buffer.BlockCopy(h.ComputeHash(Encoding.UTF8.GetBytes("NewMultiFT hello " + tunnelID)), 0, Hello, 0, HelloLength);
            }
        }

        private static byte[] ToBytes(Array key) {
            if (key == null) return new byte[0];
            byte[] b = key as byte[];
            if (b != null) return (byte[])b.Clone();
            byte[] r = new byte[key.Length];
            int i = 0;
            foreach (object o in key) r[i++] = Convert.ToByte(o);
            return r;
        }
    }

    // AES in counter mode: keystream block i = AES(nonce | i as 8 bytes big-endian), XORed with the data.
    internal sealed class CtrCipher : IDisposable {
        private const int Blocks = 256;
        private readonly Aes aes;
        private readonly ICryptoTransform ecb;
        private readonly byte[] nonce;
        private readonly byte[] counters = new byte[Blocks * 16];
        private readonly byte[] stream = new byte[Blocks * 16];
        private int pos;
        private ulong block;

        internal CtrCipher(TransferKeys keys) {
            aes = Aes.Create();
            aes.Mode = CipherMode.ECB;
            aes.Padding = PaddingMode.None;
            aes.Key = keys.AesKey;
            ecb = aes.CreateEncryptor();
            nonce = keys.Nonce;
            pos = stream.Length;
        }

        internal void Apply(byte[] buf, int offset, int count) {
            for (int i = offset, end = offset + count; i < end; i++) {
                if (pos == stream.Length) Refill();
                buf[i] ^= stream[pos++];
            }
        }

        private void Refill() {
            for (int b = 0; b < Blocks; b++) {
                int o = b * 16;
                Buffer.BlockCopy(nonce, 0, counters, o, 8);
                Wire.PutInt64(counters, o + 8, (long)block++);
            }
            int n = ecb.TransformBlock(counters, 0, counters.Length, stream, 0);
            if (n != stream.Length) throw new CryptographicException("short keystream block");
            pos = 0;
        }

        public void Dispose() {
            ecb.Dispose();
            aes.Dispose();
        }
    }

    internal static class Wire {
        internal static readonly byte[] Magic = { (byte)'N', (byte)'M', (byte)'F', (byte)'T' };

        internal static byte[] ReadExactly(Stream s, int count) {
            byte[] b = new byte[count];
            int got = 0;
            while (got < count) {
                int n = s.Read(b, got, count - got);
                if (n <= 0) throw new EndOfStreamException();
                got += n;
            }
            return b;
        }

        internal static void PutInt64(byte[] b, int offset, long v) {
            for (int i = 7; i >= 0; i--) {
                b[offset + i] = (byte)v;
                v >>= 8;
            }
        }

        internal static long GetInt64(byte[] b, int offset) {
            long v = 0;
            for (int i = 0; i < 8; i++) v = (v << 8) | b[offset + i];
            return v;
        }

        internal static bool SameBytes(byte[] a, byte[] b) {
            if (a == null || b == null || a.Length != b.Length) return false;
            int diff = 0;
            for (int i = 0; i < a.Length; i++) diff |= a[i] ^ b[i];
            return diff == 0;
        }

        // Closes with a reset, leaving no TIME_WAIT behind; wakes a thread blocked on the socket.
        internal static void Abort(Socket s) {
            Quietly(() => s.LingerState = new LingerOption(true, 0));
            Quietly(s.Close);
        }

        internal static void Quietly(Action a) {
            try {
                a();
            } catch (Exception) {
            }
        }
    }
}
