/*
 * Carries a packet session over a series of HTTP POSTs, each body formatted as data=<three-digit
 * command>:<base64 payload>. connect posts command 0, and the reply's status byte, session id and
 * UDP port raise either the connected event or the failed event. The owner then calls sendLogin
 * (command 1); the reply to that triggers command 2, which carries the session id, and the reply
 * to command 2 arrives in the connected state and starts the timer. After that, each timer tick
 * drains the queue filled by sendPacket into one command 100 post, and the packets in each reply
 * are raised as received events. Replies come back through FinPostearDatos on a callback thread,
 * and DatosRecibidos handles them according to estado.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.CompilerServices;
using System.IO;
using System.Net;
using System.Threading;

namespace SolmeVik
{
    class HttpConnection : IConnection
    {
        #region locals
        /// <summary>
        /// Login waits for the reply to command 0, HandShaking waits for the reply to the login
        /// post, and Conectado handles every later reply, including the one to command 2.
        /// </summary>
        private enum Estados
        {
            Login, HandShaking, Conectado
        }

        private Estados estado;

        private string url;

        /// <summary>
        /// Cleared by disconnect or by a failed post; while it is false, neither the timer handler
        /// nor DatosRecibidos re-arms the timer.
        /// </summary>
        private bool puedoContinuar;

        /// <summary>
        /// Holds packets waiting for the next command 100 post; it is locked on itself because
        /// sendPacket and the timer thread both touch it.
        /// </summary>
        private Queue<byte[]> paquetesPendientes;

        private int cref;

        /// <summary>
        /// Polling timer: 2000 ms normally, raised to 20000 ms after each command 100 reply, and
        /// set back to 2000 by sendPacket.
        /// </summary>
        private System.Timers.Timer timerSendHttp;

        private byte tipoRespuesta;
        /// <summary>
        /// Session id returned in the command 0 reply and written first in commands 1, 2 and 100.
        /// </summary>
        private int idSesion;
        private short udpPort;


        #endregion

        #region connection events
        private event Connection.Connected onConnected;
        private event Connection.ConnectionFailed onConnectionFailed;
        private event Connection.ConnectionLost onConnectionLost;
        private event Connection.PacketReceived onPacketReceived;

        /// <summary>
        /// Add and remove run under the instance lock (MethodImplOptions.Synchronized), so
        /// subscriptions made from different threads don't overwrite each other.
        /// </summary>
        public event Connection.Connected evConnected
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { onConnected += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { onConnected -= value; }
        }

        public event Connection.ConnectionFailed evConnectionFailed
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { onConnectionFailed += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { onConnectionFailed -= value; }
        }

        public event Connection.ConnectionLost evConnectionLost
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { onConnectionLost += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { onConnectionLost -= value; }
        }

        public event Connection.PacketReceived evPacketReceived
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { onPacketReceived += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { onPacketReceived -= value; }
	    }
        #endregion

        #region connection functions
        public HttpConnection(int reference)
        {
            this.cref = reference;
            puedoContinuar = true;
            paquetesPendientes = new Queue<byte[]>();
            // System.Timers.Timer starts disabled; it is first enabled only once a reply arrives
            // in Conectado.
            timerSendHttp = new System.Timers.Timer(2000);
            timerSendHttp.Elapsed += new System.Timers.ElapsedEventHandler(timerSendHttp_Elapsed);
        }

        private void timerSendHttp_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Disabled while a post is built so a slow tick can't overlap the next one.
            timerSendHttp.Enabled = false;
            ProcesarPendientes();
            //si se da el caso, que se corte la comunicacion
            //quedan algunos paquetes por procesar
            if (puedoContinuar)
            {
                timerSendHttp.Enabled = true;
            }
        }

        private void DatosRecibidos(string datos)
        {
            // Every reply body is base64, and the first byte of the decoded payload is always read
            // as a status.
            byte[] arrayPaquete = Convert.FromBase64String(datos);
            PacketUtil pu = new PacketUtil(arrayPaquete);

            switch (this.estado)
            {
            case Estados.Login:
                
                // Login reply layout: status byte, session id, UDP port. Status 1 accepts and
                // passes the port to the owner; any other value fails the connection.
                tipoRespuesta = pu.getByte();
                idSesion = pu.getLong();
                udpPort = pu.getInt();

                if (tipoRespuesta == 1)
                {
                    this.estado = Estados.HandShaking;
                    onConnected((ushort)udpPort);
                }
                else
                {
                    onConnectionFailed();
                }
                break;
            case Estados.HandShaking:

                tipoRespuesta = pu.getByte();
                // The command 2 payload is only the session id, written into a fresh 4-byte
                // buffer. estado moves to Conectado before the post so its reply is handled as a
                // normal poll reply.
                byte[] comando = new byte[4];
                pu = new PacketUtil(comando);
                pu.addLong(this.idSesion);
                this.estado = Estados.Conectado;
                EnviarPaquete(2, comando);
                break;
            case Estados.Conectado:
                tipoRespuesta = pu.getByte();
                switch ( tipoRespuesta )
                {
                    // Status 0 means the server ended the session, so polling stops and the loss
                    // is reported.
                    case 0:
                        disconnect( );
                        onConnectionLost( );
                        break;
                    case 1:
                        onPacketReceived( pu.getBA( ) );
                        break;
                    // Status 100 returns a batch: a byte, then a count len, then len packets, each
                    // prefixed by its length. The slower 20 s interval stays until sendPacket
                    // queues something.
                    case 100:
                        byte cant = pu.getByte( );
                        short len = pu.getInt( );
                        this.timerSendHttp.Interval = 20000;
                        for( int i = 0; i < len; i++ )
				        {
					        short cl = pu.getInt();
					        // A negative length, or one that runs past the decoded payload, ends
					        // the loop; packets already raised stay delivered. For example, with a
					        // 50-byte payload, the cursor at 40 and cl = 20, 60 > 50 stops the
					        // batch.
					        if ( cl < 0 || pu.getCursor( ) + cl > arrayPaquete.Length )
					        {
					            AuxUtils.TENet2TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Error, 0,
					                "Ref: {0} Invalid packet length {1}", cref, cl);
					            break;
					        }
					        onPacketReceived(pu.getBA(cl));
				        }
                        break;
                }
                // Re-armed after every Conectado reply; this is how the reply to command 2 starts
                // polling.
                if (this.puedoContinuar)
                {
                    this.timerSendHttp.Enabled = true;
                }
                break;
            }
        }

        private System.Net.HttpWebRequest InicializarRequest(String address)
        {
            // Each post uses a new, non-keep-alive request; passing url through ObtenerAddress
            // restores the scheme that sendLogin strips.
            System.Net.HttpWebRequest newRequest = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(ObtenerAddress(address));
            newRequest.KeepAlive = false;
            newRequest.Method = "POST";
            newRequest.ContentType = "application/x-www-form-urlencoded";
            return newRequest;
        }

        private String ObtenerAddress(String ad)
        {
            if (!ad.Contains("http://"))
            {
                ad = "http://" + ad;
            }
            return ad;
        }

        private void ProcesarPendientes()
        {
            //A 100 le mandamos:
            //IDSesionDevuelto + CantPaquetes + TamPaquete x CantPaquetes
            byte[] pedido;
            PacketUtil pu;
            // sendPacket enqueues from the caller's thread while this runs on the timer's.
            lock (paquetesPendientes)
            {
                // Reserves 6 header bytes, plus 2 length bytes and the data for each packet;
                // packets of 10 and 3 bytes give 6 + 12 + 5 = 23.
                int tam = 6;
                foreach (byte[] p in paquetesPendientes)
                    tam += 2 + p.Length;
                pedido = new byte[tam];
                pu = new PacketUtil(pedido);
                pu.addLong(this.idSesion);
                pu.addInt((short)paquetesPendientes.Count);
                // The queue is drained inside the lock, so packets enqueued after this point wait
                // for the next tick.
                while (paquetesPendientes.Count > 0)
                {
                    byte[] miPaquete = paquetesPendientes.Dequeue();
                    pu.addInt((short)miPaquete.Length);
                    pu.addBA(miPaquete);
                }
            }
            // Trimmed to the bytes written; with an empty queue only the session id and a zero
            // count remain, so each tick still polls.
            Array.Resize(ref pedido, pu.getCursor());
            EnviarPaquete(100, pedido);
        }

        private void EnviarPaquete(short comando, byte[] paquete)
        {
            // Builds data=NNN:<base64>\r \n; command 1 gives "data=001:...", and command 100 gives
            // "data=100:...".
            StringBuilder nuevoPaquete = new StringBuilder();
            nuevoPaquete.Append("data=");
            nuevoPaquete.Append(FormatearComando(comando));
            nuevoPaquete.Append(":");
            nuevoPaquete.Append(Codificar(paquete));
            nuevoPaquete.Append("\r \n");
            PostearDatos(nuevoPaquete.ToString());
        }

        private string Codificar(byte[] b)
        {
            return Convert.ToBase64String(b);
        }

        private byte[] Decodificar(string str)
        {
            return Convert.FromBase64String(str);
        }

        private string FormatearComando(int cmd)
        {
            // Pads to three digits, so 2 becomes "002".
            return String.Format("{0:000}", cmd);
        }

        private void FinPostearDatos(IAsyncResult asynchronousResult)
        {
            AuxUtils.TENet2TraceSource.TraceInformation("Ref: {0} HTTP Response", cref);
            // AsyncState is the request that PostearDatos passed to BeginGetResponse.
            System.Net.HttpWebRequest request = (System.Net.HttpWebRequest)asynchronousResult.AsyncState;

            string datos;
            try
            {
                System.Net.WebResponse response = request.EndGetResponse(asynchronousResult);
                //Get the Stream object from the response.
                System.IO.Stream responseStream = response.GetResponseStream();
                System.IO.StreamReader reader = new System.IO.StreamReader(responseStream);
                datos = reader.ReadToEnd();
                // Closed before DatosRecibidos, which may post the next request: an open response
                // holds one of the two connections allowed per server, and the third post then hangs.
                response.Close();
            }
            catch (System.Net.WebException ex)
            {
                // An error status or a network failure ends the session as a failed post does.
                puedoContinuar = false;
                AuxUtils.TENet2TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Error, 0,
                    "Ref: {0} System.Net.WebException in the response {1}", cref, ex.Message);
                if (estado != Estados.Conectado)
                {
                    onConnectionFailed();
                }
                else
                {
                    onConnectionLost();
                }
                return;
            }
            // Called outside the try, so exceptions from parsing or from event handlers are not
            // caught here.
            DatosRecibidos(datos);
        }

        private void PostearDatos(string inputData)
        {
            try
            {
                // Encode the content
                System.Text.ASCIIEncoding encoder = new System.Text.ASCIIEncoding();
                byte[] data = encoder.GetBytes(inputData);

                // Create HttpWebRequest
                System.Net.HttpWebRequest myRequest = InicializarRequest(url);
                // ContentLength is set before GetRequestStream; with ASCII encoding it equals the
                // body's character count.
                myRequest.ContentLength = data.Length;

                // Add the encoded content to the stream
                System.IO.Stream newStream = myRequest.GetRequestStream();
                newStream.Write(data, 0, data.Length);
                newStream.Close();
                
                AuxUtils.TENet2TraceSource.TraceInformation("Ref: {0} Posting data: {1}", cref, inputData);

                 // Only the response is awaited asynchronously; the upload above runs on the
                 // caller's thread.
                 myRequest.BeginGetResponse(new AsyncCallback(FinPostearDatos), myRequest);
            }
            catch (System.Net.WebException ex)
            {
                puedoContinuar = false;
                AuxUtils.TENet2TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Error, 0,
					"Ref: {0} System.Net.WebException when posting {1}", cref, ex.Message);
                // A post failure before the handshake finishes counts as a failed connection;
                // after it, as a lost one.
                if (estado != Estados.Conectado)
                {
                    onConnectionFailed();
                }
                else
                {
                    onConnectionLost();
                }
            }
        }

        public void connect(string address, ushort port)
        {
            this.estado = Estados.Login;
            puedoContinuar = true;
            url = ObtenerAddress( address );
            // Command 0 with an empty payload, the same text EnviarPaquete(0, new byte[0]) would
            // build.
            String primerPaquete = "data=000:\r \n";
            PostearDatos(primerPaquete);            
        }

        public void sendPacket(byte[] data)
        {
            // Queuing any packet brings back the 2 s polling interval.
            if (this.timerSendHttp.Interval == 20000)
            {
                this.timerSendHttp.Interval = 2000;
            }
            lock (paquetesPendientes)
            {
                paquetesPendientes.Enqueue(data);
            }
        }

        public void disconnect()
        {
            // Also keeps DatosRecibidos from polling again when called from a packet handler.
            puedoContinuar = false;
            timerSendHttp.Enabled = false;
        }

        public void sendLogin(byte[] data, String backupAddress)
        {
            this.estado = Estados.HandShaking;
            // 1024-byte work buffer, trimmed to the written length before posting.
            byte[] paquete = new byte[1024];
            PacketUtil pu = new PacketUtil(paquete);
            pu.addLong(this.idSesion);
            // The scheme is removed so ResolveIP gets a bare host; later posts add it back through
            // ObtenerAddress.
            if( this.url.StartsWith( "http://" ) )
            {
                this.url = this.url.Remove( 0, 7 );
            }
            pu.addLong( AuxUtils.ResolveIP( url ) );
            pu.addString(backupAddress);

            pu.addBA(data);
            Array.Resize<byte>( ref paquete, pu.getCursor( ) );
            EnviarPaquete(1, paquete);
        }

        /// <summary>
        /// Unlike disconnect, this can also report the loss; with raiseLost false it stops quietly.
        /// </summary>
        public void shutDown(bool raiseLost)
        {
            disconnect();
            if (raiseLost)
            {
                onConnectionLost();
            }
        }

        #endregion
    }
}
