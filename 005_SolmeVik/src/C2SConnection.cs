/*
 * Keeps one TCP session to a server using length-framed packets, and tries one reconnect per
 * established connection. connect opens the socket, and finConectar sends the 3-byte opening
 * packet; finReceive then steps through Estados. A 4-byte reply carrying the UDP port raises
 * evConnected and starts a 30-second keep-alive, and after that each packet is a 2-byte length
 * header followed by that many bytes, which are handed to evPacketReceived. On a loss,
 * shutDown(true) closes the socket, starts a 15-second timer and enters Reconectando, where
 * outgoing packets are queued. The timer's connect sends a resume packet with the UDP port and, if
 * the reply is accepted, flushes the queue. A rejected resume, or a further loss during the wait,
 * raises evConnectionLost, and a failed connect raises evConnectionFailed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using System.Runtime.CompilerServices;
using System.Diagnostics;

namespace SolmeVik {
    class C2SConnection : IConnection {
        /// <summary>
        /// RecibiendoPuertoUDP waits for the 4-byte reply to the opening packet. RecibiendoCabezal
        /// waits for a 2-byte length header, and RecibiendoDatos for the body that header
        /// announced. Reconectando covers both the timer wait and the resume handshake, and
        /// Apagando marks a closed socket.
        /// </summary>
        enum Estados { RecibiendoCabezal, RecibiendoDatos, RecibiendoPuertoUDP, Apagando, Reconectando }
        private Connection.Connected onConnected;
        /// <summary>
        /// Each event's Synchronized accessors lock the instance, so handlers can be added or
        /// removed from any thread. The backing fields are invoked directly when an event is
        /// raised.
        /// </summary>
        public event Connection.Connected evConnected { [MethodImpl(MethodImplOptions.Synchronized)] add { onConnected += value; } [MethodImpl(MethodImplOptions.Synchronized)] remove { onConnected -= value; } }
        private Connection.ConnectionFailed onConnectionFailed;
        public event Connection.ConnectionFailed evConnectionFailed { [MethodImpl(MethodImplOptions.Synchronized)] add { onConnectionFailed += value; } [MethodImpl(MethodImplOptions.Synchronized)] remove { onConnectionFailed -= value; } }
        private Connection.ConnectionLost onConnectionLost;
        public event Connection.ConnectionLost evConnectionLost { [MethodImpl(MethodImplOptions.Synchronized)] add { onConnectionLost += value; } [MethodImpl(MethodImplOptions.Synchronized)] remove { onConnectionLost -= value; } }
        private Connection.PacketReceived onPacketReceived;
        public event Connection.PacketReceived evPacketReceived { [MethodImpl(MethodImplOptions.Synchronized)] add { onPacketReceived += value; } [MethodImpl(MethodImplOptions.Synchronized)] remove { onPacketReceived -= value; } }
        private Socket socket;
        /// <summary>
        /// recBuf is the buffer the pending receive fills, and forRead is how many of its bytes are
        /// still missing. A fresh buffer is made for each header, body and reply.
        /// </summary>
        private byte[] recBuf;
        private int forRead;
        /// <summary>
        /// Makes shutDown's close and reconnect decision run as one step, even when callbacks on
        /// several threads hit errors at the same time.
        /// </summary>
        private object SyncEstado = new object();
        private Timer timACK;
        private int serverAddress;
        private int cRef = 0;
        private System.Timers.Timer tmrReconexion;
        /// <summary>
        /// Allows one reconnect per established connection. It is cleared when a loss starts the
        /// timer or a resume is rejected, and set again by each successful EndConnect.
        /// </summary>
        private bool bPuedoReconectar = true;
        /// <summary>
        /// Packets sent during Reconectando wait here, in order, until the server accepts the
        /// resume.
        /// </summary>
        private Queue<byte[]> qPaquetesPendientes;
        private object SyncCola = new object();
        /// <summary>
        /// Port from the server's first reply; it is raised with evConnected and sent back in the
        /// resume packet.
        /// </summary>
        private ushort udpServerPort;
        /// <summary>
        /// Kept by connect so that the reconnect timer can dial the same endpoint.
        /// </summary>
        private string TheAddress;
        private ushort ThePort;
        private Estados estado;


        public C2SConnection() {
        }

        public C2SConnection(int cRef) {
            this.cRef = cRef;

            // Created disabled, and shutDown enables it after a loss. It auto-resets by default,
            // so its handler turns it off first to make it fire only once.
            tmrReconexion = new System.Timers.Timer(15000);
            
            tmrReconexion.Elapsed += tmrReconexion_Elapsed;

        }

        void tmrReconexion_Elapsed(object sender, System.Timers.ElapsedEventArgs e) {
            
            tmrReconexion.Enabled = false;

            // The state is still Reconectando, so finConectar answers this connect with the resume
            // packet rather than the opening one.
            connect(TheAddress, ThePort);
            
            AuxUtils.TENet2TraceSource.TraceInformation("Ref: {0} Trying to reconnect", cRef);

        }

        public void shutDown(bool bConnectionLost) {

            // Only the first call for a connection passes this check. Reconectando is not
            // Apagando, so a call made during a reconnect closes again.
            lock (SyncEstado) {
                if (estado != Estados.Apagando) {

                    estado = Estados.Apagando;
                    // Each close step is guarded on its own, so that one failure (such as timACK
                    // still null before the port reply, or a socket that never connected) is
                    // traced and the remaining steps still run.
                    try {
                        timACK.Dispose();
                    } catch (Exception e) {
                        AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Exception disposing KA timer {1}", cRef, e);
                    }

                    try {
                        socket.Shutdown(SocketShutdown.Both);
                    } catch (Exception e) {
                        AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Exception in socket shutdown {1}", cRef, e);
                    }


                    try {
                        socket.Close();
                    } catch (Exception e) {
                        AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Exception in socket close {1}", cRef, e);
                    }

                    if (bConnectionLost) {
                        if (bPuedoReconectar) {
                            // Starts the 15-second wait, after which tmrReconexion_Elapsed calls
                            // connect again.
                            tmrReconexion.Enabled = true;

                            // Replaced before the timer fires so only packets from this outage are
                            // replayed, and before Reconectando so that no send finds it missing.
                            qPaquetesPendientes = new Queue<byte[]>();

                            estado = Estados.Reconectando;
                            bPuedoReconectar = false;


                        } else {
                            // A loss while the reconnect waits ends it: nothing reconnects after
                            // evConnectionLost.
                            tmrReconexion.Enabled = false;
                            onConnectionLost();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Timer callback that runs every 30 s once the port reply or a resume has been accepted.
        /// It sends the 2 bytes 0xFF 0xFF, and a send failure is handled as a loss.
        /// </summary>
        private void mandarKA(object state) {
            byte[] data = new byte[2];
            data[0] = 0xff;
            data[1] = 0xff;

            try {
                socket.BeginSend(data, 0, 2, SocketFlags.None, new AsyncCallback(finSend), null);
            } catch (Exception e) {
                AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error sending KA to bellevan server {1}", cRef, e);
                shutDown(true);
                return;
            }

        }

        private void envioEncolados() {

            // Called under SyncCola from the receive callback before the state leaves Reconectando,
            // so no send can queue behind the last packet drained.
            while (qPaquetesPendientes.Count > 0) {
                byte[] data;

                // The caller already holds SyncCola, and Monitor locks are reentrant, so this
                // nested lock does not block. Packets are issued with BeginSend in queue order.
                lock (SyncCola) {
                    data = qPaquetesPendientes.Dequeue();

                }

                socket.BeginSend(data, 0, data.Length, SocketFlags.None, new AsyncCallback(finSend), null);
            }
        }

        /// <summary>
        /// Completion for every receive; it dispatches on estado once recBuf is full. Each branch
        /// issues at most one new receive, so only one is pending at a time until a loss or
        /// shutDown.
        /// </summary>
        private void finReceive(IAsyncResult ia) {
            int length;

            try {
                // After shutDown the socket is closed, so a pending callback must not call
                // EndReceive on it: in Apagando, or in Reconectando while the reconnect waits.
                if (estado != Estados.Apagando && !(estado == Estados.Reconectando && tmrReconexion.Enabled))
                    length = socket.EndReceive(ia);
                else
                    return;
            } catch (Exception e) {
                AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error receiving data {1}", cRef, e);
                shutDown(true);
                return;
            }

            // Zero bytes means the server closed its end. This is handled as a loss and may start
            // a reconnect.
            if (length == 0) {
                AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Information, 0, "Ref: {0} Connection closed by it server", cRef);
                shutDown(true);

            } else {


                // Partial reads continue into the same buffer. For example, a 2-byte header that
                // arrives 1 byte at a time leaves forRead at 1, and the next receive writes at
                // offset 2 - 1 = 1.
                forRead -= length;
                if (forRead > 0) {

                    try {
                        socket.BeginReceive(recBuf, recBuf.Length - forRead, forRead, SocketFlags.None,
                                       new AsyncCallback(finReceive), null);
                    } catch (Exception e) {
                        AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error receiving data {1}", cRef, e);
                        shutDown(true);
                        return;
                    }

                } else {
                    switch (estado) {
                        case Estados.RecibiendoPuertoUDP:
                            // The port comes from the 4-byte reply. evConnected fires before the
                            // keep-alive timer starts and before header reading begins.
                            PacketUtil p = new PacketUtil(recBuf);
                            udpServerPort = (ushort)p.getInt(2);
                            onConnected(udpServerPort);
                            // The first keep-alive is sent after 30 s, then one every 30 s.
                            timACK = new Timer(mandarKA, null, 30000, 30000);

                            estado = Estados.RecibiendoCabezal;
                            forRead = 2;
                            recBuf = new byte[forRead];
                            try {
                                socket.BeginReceive(recBuf, 0, forRead, SocketFlags.None,
                                               new AsyncCallback(finReceive), null);
                            } catch (Exception e) {
                                AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error receiving data {1}", cRef, e);
                                shutDown(true);
                                return;
                            }
                            break;
                        case Estados.Reconectando:

                            // Only the last of the 3 reply bytes is checked, and 0x1A accepts the
                            // resume.
                            if (recBuf[recBuf.Length - 1] == 0x1A) {


                                // Holding SyncCola across both the drain and the state change also
                                // stops addHeaderAndSend from sending directly ahead of the queued
                                // packets.
                                lock (SyncCola) {
                                    envioEncolados();
                                    estado = Estados.RecibiendoCabezal;
                                }

                            } else {
                                // A refused resume clears bPuedoReconectar, so shutDown(true)
                                // skips the timer and raises evConnectionLost.
                                bPuedoReconectar = false;
                                shutDown(true);
                                return;
                            }

                            recBuf = new byte[2];
                            forRead = 2;

                            // shutDown disposed the old keep-alive timer, so a new one starts for
                            // the resumed session.
                            timACK = new Timer(mandarKA, null, 30000, 30000);

                            try {
                                socket.BeginReceive(recBuf, 0, forRead, SocketFlags.None,
                                               new AsyncCallback(finReceive), null);
                            } catch (Exception e) {
                                AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error receiving data {1}", cRef, e);
                                shutDown(true);
                                return;
                            }

                            break;
                        case Estados.RecibiendoCabezal:

                            PacketUtil p2 = new PacketUtil(recBuf);
                            // The 2-byte header gives the body length. A header of 0 is handled as
                            // a loss, and break leaves no receive pending.
                            forRead = p2.getInt();
                            if (forRead == 0) {
                                AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error receiving data from server, packet length was {1}", cRef, forRead.ToString());
                                shutDown(true);
                                break;
                            }

                            estado = Estados.RecibiendoDatos;
                            recBuf = new byte[forRead];
                            try {
                                socket.BeginReceive(recBuf, 0, forRead, SocketFlags.None,
                                               new AsyncCallback(finReceive), null);
                            } catch (Exception e) {
                                AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error receiving data {1}", cRef, e);
                                shutDown(true);
                                return;
                            }
                            break;
                        case Estados.RecibiendoDatos:
                            // The handler may call disconnect, or shutDown(true) on a packet out of
                            // sequence; the state is rechecked afterwards so no new receive is
                            // issued on a closed socket.
                            onPacketReceived(recBuf);

                            if (estado != Estados.Apagando && estado != Estados.Reconectando) {

                                estado = Estados.RecibiendoCabezal;
                                forRead = 2;
                                recBuf = new byte[forRead];
                                try {
                                    socket.BeginReceive(recBuf, 0, forRead, SocketFlags.None,
                                                   new AsyncCallback(finReceive), null);
                                } catch (Exception e) {
                                    AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error receiving data {1}", cRef, e);
                                    shutDown(true);
                                    return;
                                }
                            }
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Completion of connect, for both the first connection and a reconnect. A failure raises
        /// evConnectionFailed and closes without scheduling a reconnect, so a failed reconnect
        /// attempt ends here.
        /// </summary>
        private void finConectar(IAsyncResult ia) {
            try {
                socket.EndConnect(ia);
            } catch (Exception e) {
                AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error connecting to bellevan server {1}", cRef, e);
                onConnectionFailed();
                shutDown(false);
                return;
            }

            // Re-arms one reconnect for this new connection.
            bPuedoReconectar = true;

            if (estado != Estados.Reconectando) {

                // Opening packet in the framing used by addHeaderAndSend: a 2-byte length of 1,
                // then command byte 0 with no data.
                byte[] data = new byte[3];
                PacketUtil p = new PacketUtil(data);
                p.addInt(1);
                p.addByte(0);
                try {
                    socket.BeginSend(data, 0, 3, SocketFlags.None, new AsyncCallback(finSend), null);
                } catch (Exception e) {
                    AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error sending first packet bellevan server {1}", cRef, e);
                    onConnectionFailed();
                    shutDown(false);
                    return;
                }

                // These are set before BeginReceive because its callback may run at once and reads
                // recBuf, forRead and estado.
                recBuf = new byte[4];
                forRead = 4;
                estado = Estados.RecibiendoPuertoUDP;

                try {
                    socket.BeginReceive(recBuf, 0, forRead, SocketFlags.None, new AsyncCallback(finReceive), null);
                } catch (Exception e) {
                    AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error receiving data {1}", cRef, e);
                    onConnectionFailed();
                    shutDown(false);
                    return;
                }
            } else {

                // Resume packet of 5 bytes: length 3, command 0x19, then the 2-byte UDP port from
                // the first session.
                byte[] myUDP = new byte[2];
                PacketUtil pUdp = new PacketUtil(myUDP);

                pUdp.addInt((short)udpServerPort);

                byte[] reconnectData = new byte[5];
                PacketUtil p = new PacketUtil(reconnectData);
                p.addInt(3);
                p.addByte(0x19);
                p.addBA(myUDP);


                try {
                    socket.BeginSend(reconnectData, 0, reconnectData.Length, SocketFlags.None, new AsyncCallback(finSend), null);
                } catch (Exception e) {
                    AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error sending reconnection packet {1}", cRef, e);
                    shutDown(true);
                    return;
                }
                try {
                    // Expects a 3-byte reply, which finReceive's Reconectando branch checks.
                    recBuf = new byte[3];
                    forRead = 3;
                    socket.BeginReceive(recBuf, 0, 3, SocketFlags.None, new AsyncCallback(finReceive), null);
                } catch (Exception e) {
                    AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error trying to reconnect {1}", cRef, e);
                    shutDown(true);
                }

            }
        }

        public void connect(string address, ushort port) {
            ThePort = port;
            TheAddress = address;
            
            // Each call makes a new socket, so a reconnect replaces the one that shutDown closed.
            socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            try {
                // Resolves the first IPv4 address for sendLogin. A host with none throws here, and
                // this is reported as a failed connect.
                serverAddress = AuxUtils.ResolveIP(address);
                socket.BeginConnect(address, port, new AsyncCallback(finConectar), null);
            } catch (Exception e) {
                AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error connecting to bellevan server {1}", cRef, e);
                onConnectionFailed();
                shutDown(false);
                return;
            }
        }

        public void disconnect() {
            // A logout while waiting to reconnect cancels the reconnect.
            tmrReconexion.Enabled = false;
            // With the timer off, shutDown(false) only closes the socket and raises no event.
            shutDown(false);
        }

        /// <summary>
        /// Completion for every BeginSend (keep-alive, opening, resume and queued packets). A
        /// failed send is handled as a loss.
        /// </summary>
        private void finSend(IAsyncResult ia) {
            try {
                socket.EndSend(ia);
            } catch (Exception) {
                shutDown(true);
                return;
            }
        }

        /// <summary>
        /// Frames a payload as a 2-byte length (payload plus the command byte), then the command
        /// byte, then the payload. For example, 4 bytes of data give a 7-byte packet with a length
        /// of 5.
        /// </summary>
        private void addHeaderAndSend(byte cmd, byte[] data) {
            byte[] sendData = new byte[data.Length + 3];
            PacketUtil p = new PacketUtil(sendData);

            p.addInt((short)(data.Length + 1));
            p.addByte(cmd);
            p.addBA(data);

            // The state is read under SyncCola, which the reconnect holds while it drains the
            // queue and leaves Reconectando.
            lock (SyncCola) {
                if (estado != Estados.Reconectando) {
                    try {
                        // Sent at once: under Mono a BeginSend still queued when disconnect closes the
                        // socket is dropped, and the logout's last packet was lost that way.
                        socket.Send(sendData, 0, sendData.Length, SocketFlags.None);
                    } catch (Exception e) {
                        AuxUtils.TENet2TraceSource.TraceEvent(TraceEventType.Error, 0, "Ref: {0} Error sending data to bellevan server {1}", cRef, e);
                        shutDown(true);
                        return;
                    }
                } else {
                    // Held here until envioEncolados replays it after an accepted resume.
                    qPaquetesPendientes.Enqueue(sendData);
                }
            }
        }

        /// <summary>
        /// Writes the login payload into a 10000-byte scratch buffer, then cuts it to the written
        /// length. The payload is the packed server address from connect, backupAddress, the three
        /// fixed numbers and the caller's data, sent as command 0x01. connect must have resolved
        /// the server first.
        /// </summary>
        public void sendLogin(byte[] data, string backupAddress) {
            byte[] sendData = new byte[10000];
            PacketUtil p = new PacketUtil(sendData);

            p.addLong(serverAddress);
            p.addString(backupAddress);
            p.addInt(5001);
            p.addInt(5002);
            p.addInt(9210);
            p.addBA(data);

            System.Array.Resize(ref sendData, p.getCursor());

            addHeaderAndSend(0x01, sendData);
        }

        /// <summary>
        /// Ordinary packets use command 0x64.
        /// </summary>
        public void sendPacket(byte[] data) {
            addHeaderAndSend(0x64, data);
        }
    }
}
