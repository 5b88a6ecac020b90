// Stand-in for NewMultiFT, the file-transfer component NorviTro drives (outside code that can't be had here).
// Only the members NorviTro calls.
//
// It moves the file directly over TCP: the receiving side listens and the sending side connects to
// remoteIP:port. The tunnel server given to Init (tunnelIP:tunnelPort) is not used: there is no
// relayed transfer, so both peers must reach each other directly.
//
// Nothing is bound at Init, so every CFTMgr in a process can use the same port: RcvFile registers the
// transfer by tunnel id with the process's one listener for (Init's local address, port), started on
// first need and stopped once no transfer waits on it.
//
// Wire format: the sender sends the tunnel id (BinaryWriter string), then the file AES-CBC encrypted
// with the transfer's key, then shuts down its sending side. The receiver answers one byte once the
// file is written, and closes after the sender does.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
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
        private IPAddress localIP;

        // Only localIP is used: the receiving port comes with each RcvFile, the tunnel isn't used and
        // maxTransfers isn't enforced.
        public void Init(string localIP, short localPort, string tunnelIP, short tunnelPort, short maxTransfers) {
            this.localIP = IPAddress.Parse(localIP);
        }

        public byte[] GetRandomKey() {
            byte[] key = new byte[16];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create()) rng.GetBytes(key);
            return key;
        }

        public CFileTransfer SendFile(string path, string remoteIP, short port, string tunnelID, Array key) {
            CFileTransfer t = new CFileTransfer { Path = path, TunnelID = tunnelID, Key = (byte[])key };
            new Thread(() => t.Send(remoteIP, (ushort)port)) { IsBackground = true }.Start();
            return t;
        }

        // remoteIP isn't checked: whoever connects with the tunnel id gets the transfer.
        public CFileTransfer RcvFile(string path, int size, string remoteIP, short port, string tunnelID, Array key) {
            CFileTransfer t = new CFileTransfer { Path = path, Size = size, TunnelID = tunnelID, Key = (byte[])key };
            Listener.Register(t, new IPEndPoint(localIP, (ushort)port));
            return t;
        }
    }

    public class CFileTransfer {
        public event DoneEventHandler Done;

        internal string Path, TunnelID;
        internal byte[] Key;
        internal long Size;
        internal Listener WaitingOn; // guarded by Listener's lock
        private readonly object gate = new object();
        private Socket socket;
        private bool ended; // completed or cancelled
        private volatile int progress;

        // Percentage of the file sent or received, 0 to 100.
        public int Progress {
            get { return progress; }
        }

        // Closes the connection (or stops waiting for one); no Done follows.
        public void Cancel() {
            lock (gate) {
                if (ended) return;
                ended = true;
                if (socket != null) Drop(socket);
            }
            Listener.Unregister(this);
        }

        internal void Send(string remoteIP, int port) {
            Socket s = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            try {
                Attach(s);
                s.Connect(IPAddress.Parse(remoteIP), port);
                NetworkStream ns = new NetworkStream(s);
                new BinaryWriter(ns).Write(TunnelID);
                using (FileStream fs = File.OpenRead(Path)) {
                    CryptoStream cs = new CryptoStream(ns, Cipher().CreateEncryptor(), CryptoStreamMode.Write);
                    Copy(fs, cs, fs.Length);
                    cs.FlushFinalBlock();
                }
                s.Shutdown(SocketShutdown.Send);
                if (s.Receive(new byte[1]) == 1 && Finish()) Done?.Invoke();
            } catch (Exception) {
                // The transfer just ends.
            } finally {
                s.Close();
            }
        }

        // Runs on the listener's thread for the connection that named this transfer.
        internal void Receive(Socket s, NetworkStream ns) {
            bool whole = false;
            try {
                Attach(s);
                using (FileStream fs = File.Create(Path))
                    Copy(new CryptoStream(ns, Cipher().CreateDecryptor(), CryptoStreamMode.Read), fs, Size);
                whole = true;
                if (!Finish()) return;
                s.Send(new byte[1]);
                Done?.Invoke();
                s.Receive(new byte[1]); // wait for the sender to close first
            } catch (Exception) {
                // The transfer just ends.
            } finally {
                if (whole) {
                    s.Close();
                } else {
                    Drop(s);
                    try { File.Delete(Path); } catch (Exception) { }
                }
            }
        }

        private void Attach(Socket s) {
            lock (gate) {
                if (ended) throw new OperationCanceledException();
                socket = s;
            }
        }

        private bool Finish() {
            lock (gate) {
                if (ended) return false;
                ended = true;
            }
            progress = 100;
            return true;
        }

        private void Copy(Stream from, Stream to, long total) {
            byte[] buf = new byte[64 * 1024];
            for (long done = 0; done < total; ) {
                int n = from.Read(buf, 0, (int)Math.Min(buf.Length, total - done));
                if (n <= 0) throw new EndOfStreamException();
                to.Write(buf, 0, n);
                done += n;
                progress = (int)(done * 100 / total);
            }
        }

        // Each key serves one transfer, so a fixed IV is fine.
        private Aes Cipher() {
            Aes aes = Aes.Create();
            aes.Key = Key;
            aes.IV = new byte[16];
            return aes;
        }

        // Closes with a reset, which leaves no TIME_WAIT behind and wakes a thread blocked on the socket.
        internal static void Drop(Socket s) {
            try {
                s.LingerState = new LingerOption(true, 0);
                s.Close();
            } catch (Exception) {
            }
        }
    }

    // The process's listener for one (address, port), shared by every CFTMgr. No ReuseAddress (under
    // Mono it also sets SO_REUSEPORT); the receiving side closes only after the sender, or with a reset,
    // so the port isn't left in TIME_WAIT and the listener can start again.
    internal class Listener {
        private static readonly Dictionary<IPEndPoint, Listener> all = new Dictionary<IPEndPoint, Listener>();
        private readonly IPEndPoint endPoint;
        private readonly TcpListener tcp;
        private readonly Dictionary<string, CFileTransfer> waiting = new Dictionary<string, CFileTransfer>();

        private Listener(IPEndPoint endPoint) {
            this.endPoint = endPoint;
            tcp = new TcpListener(endPoint);
            tcp.Start();
            new Thread(AcceptLoop) { IsBackground = true }.Start();
        }

        internal static void Register(CFileTransfer t, IPEndPoint endPoint) {
            lock (all) {
                Listener l;
                if (!all.TryGetValue(endPoint, out l)) all.Add(endPoint, l = new Listener(endPoint));
                l.waiting[t.TunnelID] = t;
                t.WaitingOn = l;
            }
        }

        internal static void Unregister(CFileTransfer t) {
            lock (all) {
                Listener l = t.WaitingOn;
                if (l == null) return;
                t.WaitingOn = null;
                l.waiting.Remove(t.TunnelID);
                if (l.waiting.Count == 0) {
                    all.Remove(l.endPoint);
                    l.tcp.Stop();
                }
            }
        }

        private void AcceptLoop() {
            try {
                while (true) {
                    Socket s = tcp.AcceptSocket();
                    new Thread(() => Handle(s)) { IsBackground = true }.Start();
                }
            } catch (Exception) {
                // Stopped.
            }
        }

        private void Handle(Socket s) {
            try {
                NetworkStream ns = new NetworkStream(s);
                string id = new BinaryReader(ns).ReadString();
                CFileTransfer t;
                lock (all) {
                    if (waiting.TryGetValue(id, out t)) Unregister(t);
                }
                if (t != null) t.Receive(s, ns);
                else CFileTransfer.Drop(s);
            } catch (Exception) {
                CFileTransfer.Drop(s);
            }
        }
    }
}
