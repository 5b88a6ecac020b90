// Stand-in for the chat server that TESecurity (005_SolmeVik) logs in to; the real one can't be had here.
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using SolmeVik;

namespace ChatServer {
    /// <summary>
    /// One client of the server, from its TCP handshake or HTTP command 000 on: the UDP port it was
    /// given (the token a TCP reconnect names), and after login the user, the session key and both
    /// sequence counters. Packets reach it through its TCP socket, or wait in the outbox while the
    /// TCP socket is down or until HTTP polls for them.
    /// </summary>
    public class Session {
        public int UserId { get; internal set; }
        public string User { get; internal set; }
        public ushort UdpPort { get; internal set; }
        /// <summary>HTTP session id; 0 for a TCP session.</summary>
        public int HttpId { get; internal set; }
        public bool IsHttp { get { return HttpId != 0; } }

        internal byte[] Key;
        internal int InSeq, OutSeq;
        internal bool LoggedIn;
        /// <summary>HTTP: the encrypted login reply, handed out as the answer to command 002.</summary>
        internal byte[] LoginReply;
        internal Socket Socket;
        internal DateTime DetachedAt;
        internal DateTime LastSeen = DateTime.UtcNow;
        internal readonly Queue<byte[]> Outbox = new Queue<byte[]>();
        internal readonly object Lock = new object();

        /// <summary>
        /// Both sides start their sequence numbers from the session key's first three bytes
        /// (TESecurity.conexion_evConnected).
        /// </summary>
        internal void SetKey(byte[] key) {
            Key = key;
            InSeq = key[0] + (key[1] << 8) + (key[2] << 16);
            OutSeq = InSeq;
        }

        /// <summary>
        /// Pads to a multiple of 8 with zeros and encrypts with the session key.
        /// </summary>
        internal static byte[] Encrypt(byte[] plain, int length, byte[] key) {
            int padded = (length + 7) / 8 * 8;
            byte[] buf = new byte[padded];
            Array.Copy(plain, buf, length);
            byte[] result = new byte[padded];
            NativeDiffie.IEncrypt(buf, padded, key, key.Length, result);
            return result;
        }

        internal static byte[] Decrypt(byte[] data, int offset, int length, byte[] key) {
            byte[] buf = new byte[length];
            Array.Copy(data, offset, buf, 0, length);
            byte[] result = new byte[length];
            NativeDiffie.IDecrypt(buf, length, key, key.Length, result);
            return result;
        }

        /// <summary>
        /// A session packet as TESecurity.sendPacket writes it: [length short = data + 8][seq long]
        /// [2 zero bytes][data], padded to 8 and encrypted.
        /// </summary>
        internal byte[] Seal(byte[] data, int seq) {
            byte[] packet = new byte[data.Length + 8];
            PacketUtil pu = new PacketUtil(packet);
            pu.addInt((short)(data.Length + 8));
            pu.addLong(seq);
            pu.addBA(8, data);
            return Encrypt(packet, packet.Length, Key);
        }

        /// <summary>
        /// Reads a packet as TESecurity.conexion_evPacketReceived does. Returns false only for a
        /// packet out of sequence longer than 8 bytes (the client drops the connection on it);
        /// data is null when there is nothing to hand on.
        /// </summary>
        internal bool Open(byte[] packet, out byte[] data, out string error) {
            data = null;
            error = null;
            byte[] plain = new byte[packet.Length + 8];
            NativeDiffie.IDecrypt(packet, packet.Length, Key, Key.Length, plain);
            PacketUtil pu = new PacketUtil(plain);
            int len = pu.getInt();
            int seq = pu.getLong();
            if (seq != InSeq) {
                if (packet.Length > 8) {
                    error = "Packet out of sequence Expected: " + InSeq + " Received: " + seq;
                    return false;
                }
                return true;
            }
            InSeq++;
            if (packet.Length < 9)
                error = "Packet too short";
            else if (len < 8 || len > packet.Length)
                error = "Invalid packet length " + len;
            else
                data = pu.getBA(8, len - 8);
            return true;
        }

        /// <summary>
        /// Under Lock: the packet goes out on the socket, or waits in the outbox when there is none.
        /// </summary>
        internal void Push(byte[] packet) {
            if (Socket != null) {
                try {
                    Socket.Send(Frame(packet));
                    return;
                } catch (Exception) {
                    Detach();
                }
            }
            Outbox.Enqueue(packet);
        }

        /// <summary>
        /// Under Lock: sends what waits in the outbox on the socket.
        /// </summary>
        internal void Flush() {
            while (Socket != null && Outbox.Count > 0) {
                byte[] packet = Outbox.Peek();
                try {
                    Socket.Send(Frame(packet));
                } catch (Exception) {
                    Detach();
                    return;
                }
                Outbox.Dequeue();
            }
        }

        /// <summary>
        /// Under Lock: the socket is closed and the session waits for a reconnect.
        /// </summary>
        internal void Detach() {
            if (Socket == null)
                return;
            try {
                Socket.Close();
            } catch (Exception) {
            }
            Socket = null;
            DetachedAt = DateTime.UtcNow;
        }

        /// <summary>
        /// Server to client TCP frame: [length short][data], no command byte (C2SConnection.finReceive).
        /// </summary>
        internal static byte[] Frame(byte[] data) {
            byte[] frame = new byte[data.Length + 2];
            PacketUtil pu = new PacketUtil(frame);
            pu.addInt((short)data.Length);
            pu.addBA(data);
            return frame;
        }
    }
}
