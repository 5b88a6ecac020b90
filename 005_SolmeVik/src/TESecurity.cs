/*
 * Runs an encrypted login and packet session on top of an IConnection, either TCP or HTTP
 * depending on the mode. init picks the transport, subscribes to its events, and loads a cached
 * volume serial and the server key from the first line of net.dll. login stores the credentials
 * and connects. When the transport reports connected, a new key pair and session key are made, the
 * credentials and registration data are encrypted and sent through sendLogin, and estado moves to
 * Login. The first packet after that is decoded as the login reply; each later one is decrypted,
 * checked against inSeq and its length, and raised as a packet, while sendPacket frames, numbers
 * and encrypts outgoing data with the same session key.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Management;

namespace SolmeVik
{
	public class TESecurity
	{
		#region Eventos
		public delegate void DebugString( string dbgStr );
		public delegate void LoginCmd( byte[] packet );
		public delegate void LoginFailed();
		public delegate void LoginOk( int userId, int localIP, string webServer );
		public delegate void LostConnection();
		public delegate void PacketReceived( byte[] packet );
		
		private event LoginCmd onLoginCmd;
		private event LoginFailed onLoginFailed;
		private event LoginOk onLoginOk;
        private event LostConnection onLostConnection;
		private event PacketReceived onPacketReceived;

		public event LoginCmd evLoginCmd
		{
			[MethodImpl( MethodImplOptions.Synchronized )]
			add { onLoginCmd += value; }
			[MethodImpl( MethodImplOptions.Synchronized )]
			remove { onLoginCmd -= value; }
		}
		
		public event LoginFailed evLoginFailed
		{
			[MethodImpl( MethodImplOptions.Synchronized )]
			add { onLoginFailed += value; }
			[MethodImpl( MethodImplOptions.Synchronized )]
			remove { onLoginFailed -= value; }
		}
		
		public event LoginOk evLoginOk
		{
			[MethodImpl( MethodImplOptions.Synchronized )]
			add { onLoginOk += value; }
			[MethodImpl( MethodImplOptions.Synchronized )]
			remove { onLoginOk -= value; }
		}
		
		public event LostConnection evLostConnection
		{
			[MethodImpl( MethodImplOptions.Synchronized )]
			add { onLostConnection += value; }
			[MethodImpl( MethodImplOptions.Synchronized )]
			remove { onLostConnection -= value; }
		}
		
		public event PacketReceived evPacketReceived
		{
			[MethodImpl( MethodImplOptions.Synchronized )]
			add { onPacketReceived += value; }
			[MethodImpl( MethodImplOptions.Synchronized )]
			remove { onPacketReceived -= value; }
		}
		#endregion
		#region Busquedas
		/// <summary>
		/// Static, so key generation and the serial lookup are serialised across all instances.
		/// </summary>
		private static object sLock = new object();
		private static object hddLock = new object();
        #endregion

        #region Declaracion y Definiciones
        public enum ConnectionMode { TCP, HTTP }

        private enum Estados
        {
            Start, Connecting, RegisteringAndConnecting, Connected, Login, PostLogin, Disconnected
        }
		private ushort udpPort = 0;
		private Estados estado = Estados.Start;
		/// <summary>
		/// The 128-byte key buffers are filled by the Diffie calls in conexion_evConnected;
		/// claveServer is filled from net.dll.
		/// </summary>
		private byte[] clavePublica = new byte[128];
		private byte[] clavePrivada = new byte[128];
		private byte[] claveSesion = new byte[128];
        /// <summary>
        /// The volume serial is computed once per process and reused by every instance.
        /// </summary>
        private static string sHDD;
        private byte[] claveServer = new byte[128];
		/// <summary>
		/// Next expected incoming and next outgoing sequence numbers; both are reset from the
		/// session key at each login.
		/// </summary>
		private int inSeq;
		private int outSeq;
		private string serverAddress;
        private string backupServerAddress;
		private string user;
		private string password;
		private int appID = 0;
		private int appVersion;
		private int appLang = 1;
		/// <summary>
		/// Sent in the login command; it stays empty if the serial lookup throws.
		/// </summary>
		private string appHD = "";
		private byte[] regData;
		private object seqLock = new object();
		private int userID;
		private int IP;
		private short port1, port2;
		private int localIP;
		private string webServer;
		private int cRef = 0;
		public ConnectionMode ConnectionType
		{
			get { return _ConnectionMode; }
			set { _ConnectionMode = value; }
		}
		private ConnectionMode _ConnectionMode;
        private IConnection conexion;
        #endregion

        #region Constructors
        public TESecurity( ConnectionMode cMode )
        {
            this._ConnectionMode = cMode;
            init( );
        }

        public TESecurity( int cRef, ConnectionMode cMode )
        {
            this.cRef = cRef;
            this._ConnectionMode = cMode;
            init( );
        }

        private void init( )
        {
            // The transport is chosen only here, so changing ConnectionType later doesn't replace
            // conexion.
            switch ( _ConnectionMode )
            {
                case ConnectionMode.TCP:
                    conexion = new C2SConnection(cRef);
                    break;
                case ConnectionMode.HTTP:
                    conexion = new HttpConnection(cRef);
                    break;
            }
            conexion.evConnected += new Connection.Connected( conexion_evConnected );
            conexion.evConnectionFailed += new Connection.ConnectionFailed( conexion_evConnectionFailed );
            conexion.evConnectionLost += new Connection.ConnectionLost( conexion_evConnectionLost );
            conexion.evPacketReceived += new Connection.PacketReceived( conexion_evPacketReceived );
            try
            {
                lock ( hddLock )
                {
                    if ( sHDD == null )
                    {
                        // Looks up the drive of the current directory, for example "C:" from
                        // "C:\app".
                        ManagementObject disk = new ManagementObject( "Win32_LogicalDisk.DeviceID=\"" + System.Environment.CurrentDirectory.Substring( 0, 2 ) + "\"" );
                        byte[] serial = new byte[4];
                        Diffie.String2Hex( disk[ "VolumeSerialNumber" ].ToString( ), serial );
                        // Big-endian: bytes 12 34 56 78 (hex) give 0x12345678 = 305419896. The int
                        // cast wraps values from 0x80000000 up, so A0 00 00 00 becomes
                        // -1610612736.
                        long iSerial = serial[ 3 ] + serial[ 2 ] * 256 + serial[ 1 ] * 256 * 256 + serial[ 0 ] * 256L * 256L * 256L;
                        sHDD = ( ( int ) iSerial ).ToString( );
                    }
                    appHD = sHDD;
                }
            }
            catch ( Exception e )
            {
                AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
					"Ref: {0} Exception in serial get {1}", cRef, e );
            }
            try
            {
                // A net.dll in the current directory takes precedence over the one in the system
                // folder.
                if ( System.IO.File.Exists( System.Environment.CurrentDirectory + "\\net.dll" ) )
                {
                    setNetPath( System.Environment.CurrentDirectory );
                }
                else
                {
                    setNetPath( Environment.GetFolderPath( Environment.SpecialFolder.System ) );
                }
            }
            catch ( System.IO.FileNotFoundException e )
            {
                AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
					"Ref: {0} File Not Found Exception net.dll {1}", cRef, e );
            }
        }
        #endregion

        #region Event Functions
		private void conexion_evPacketReceived( byte[] data )
		{
			byte[] desencriptado;
			PacketUtil pu;
			byte cmd;
			if ( estado == Estados.Login )
			{
				// The state moves first, so only the first packet after the login command is
				// treated as the reply.
				estado = Estados.PostLogin;
				desencriptado = new byte[data.Length];
				// The login reply is decrypted at its own length and has no length or sequence
				// header.
				Diffie.IDecrypt( data, data.Length, claveSesion, 128, desencriptado );
				pu = new PacketUtil( desencriptado );
				cmd = pu.getByte( );
				if ( cmd == 0 )
				{ //login ok
					try
					{
						// Fields in order: user id, IP, two ports, local IP, web server. If
						// parsing throws, LoginOk is still raised with whatever the fields already
						// held.
						userID = pu.getLong( );
						IP = pu.getLong( );
						port1 = pu.getInt( );
						port2 = pu.getInt( );
						localIP = pu.getLong( );
						webServer = pu.getString( );
					}
					catch ( Exception e )
					{
						AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
							"Ref: {0} Exception when processing byte[] {1}", cRef, e );
					}
					try
					{
						onLoginOk( userID, localIP, webServer );
					}
					catch ( Exception e )
					{
						AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
							"Ref: {0} Exception invoking evLoginOK {1}", cRef, e );
					}
				}
				else if ( cmd == 1 )
				{ //redireccion de login
					AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
						"Ref: {0} Login redirection not implemented", cRef );
					try
					{
						onLoginFailed( );
					}
					catch ( Exception e )
					{
						AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
							"Ref: {0} Exception invoking evLoginFailed {1}", cRef, e );
					}
				}
				else
				{ //Cualquier otra cosa
					AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Warning, 0,
						"Ref: {0} Login cmd: {1}", cRef, cmd );
					try
					{
						// Any other command passes the whole decrypted reply to the owner; the
						// transport is then shut down without a lost event, but only if the
						// handler returns normally.
						onLoginCmd( desencriptado );
						conexion.shutDown(false);
					}
					catch ( Exception e )
					{
						AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
							"Ref: {0} Exception invoking evLoginCmd {1}", cRef, e );
					}
				}
			}
			else
			{
				// Frames carry a length and a sequence number, with the payload starting at offset
				// 8; the length includes those 8 bytes.
				desencriptado = new byte[data.Length + 8];
				Diffie.IDecrypt( data, data.Length, claveSesion, 128, desencriptado );
				pu = new PacketUtil( desencriptado );
				int len = pu.getInt( );
				int seq = pu.getLong( );
				// inSeq advances on a matching number even if the packet is then rejected for its
				// length, so later packets stay in step.
				if ( seq == inSeq )
				{
					inSeq++;
					if ( data.Length < 9 )
					{
						AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
							"Ref: {0} Packet too short", cRef );
					}
					else if ( len < 8 || len > data.Length )
					{
						AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
							"Ref: {0} Invalid packet length {1}", cRef, len );
					}
					else
					{
						try
						{
							// For example, a 5-byte payload sent with len 13 in a 16-byte frame:
							// 13 lies within 8..16, so 5 bytes from offset 8 are raised.
							onPacketReceived( pu.getBA( 8, ( len - 8 ) ) );
						}
						catch ( Exception e )
						{
							AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
								"Ref: {0} Exception invoking evPacketReceived {1}", cRef, e );
						}
					}
				}
				else
				{
					// A mismatched frame of 8 bytes or fewer is dropped silently; a longer one
					// ends the session with a lost event.
					if ( data.Length > 8 )
					{
						AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
							"Ref: {0} Packet out of sequence Expected: {1} Received: {2}", cRef, inSeq.ToString( ), seq );
						conexion.shutDown( true );
					}
				}
			}
		}

		private void conexion_evConnectionLost( )
		{
			// Exceptions from the owner's handler are traced rather than passed back into the
			// transport's thread.
			try
			{
				onLostConnection( );
			}
			catch ( Exception e )
			{
				AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
					"Ref: {0} Exception invoking evConnectionLost {1}", cRef, e );
			}
		}

		private void conexion_evConnectionFailed( )
		{
			try
			{
				// A transport failure at any stage reaches the owner as a failed login.
				onLoginFailed( );
			}
			catch ( Exception e )
			{
				AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
					"Ref: {0} Exception invoking evConnectionFailed {1}", cRef, e );
			}
		}

		private void conexion_evConnected( ushort udpPort )
		{
			int packetLen;
			byte[] credenciales, cmd;
			PacketUtil pu, pucred;
			byte[] paddedRegData;
			// Valid only while a login is in progress; otherwise it is reported as a failed login.
			if ( !( estado == Estados.Connecting || estado == Estados.RegisteringAndConnecting ) )
			{
				AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
					"Ref: {0} Invalid Call to conexion_evConnected", cRef );
				try
				{
					onLoginFailed( );
				}
				catch ( Exception e )
				{
					AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
						"Ref: {0} Exception invoking evConnectionFailed {1}", cRef, e );
				}
				return;
            }
            this.udpPort = udpPort;
			// Every login makes its own key pair and session key, and so its own sequence numbers.
			lock ( sLock )
			{
				Diffie.GetRandomPrivateKey( clavePrivada );
				Diffie.ComputeSendKey( clavePublica, clavePrivada );
				Diffie.GetSecretKey( claveSesion, claveServer, clavePrivada );
			}
			// Low three bytes of the session key, little-endian: 01 02 03 gives 0x030201 = 197121,
			// and both directions start from it.
			inSeq = claveSesion[ 0 ] + ( claveSesion[ 1 ] << 8 ) + ( claveSesion[ 2 ] << 16 );
			outSeq = inSeq;
			// 2 bytes for the UDP port plus each string's length plus one byte per string, rounded
			// up to a multiple of 8; user "ana" and password "secret" give 13, padded to 16.
			packetLen = 2 + user.Length + 1 + password.Length + 1;
			if ( packetLen % 8 > 0 ) packetLen = ( packetLen / 8 + 1 ) * 8;
			cmd = new byte[10241];
			credenciales = new byte[packetLen];
			pu = new PacketUtil( cmd );
			pucred = new PacketUtil( credenciales );

			pucred.addInt( ( short ) udpPort );
			pucred.addString( user );
			pucred.addString( password );

			// Login command order: version, public key, encrypted credentials, app id, language,
			// volume serial, encrypted registration data.
			pu.addLong( appVersion );
			pu.addBA( clavePublica );
			pu.addBA( encriptar( credenciales ) );
			pu.addLong( appID );
			pu.addLong( appLang );
			pu.addString( appHD );

			// Registration data is zero-padded to a multiple of 8 before encryption, for example
			// 20 bytes to 24.
			packetLen = regData.Length;
			if ( packetLen % 8 > 0 ) packetLen = ( packetLen / 8 + 1 ) * 8;
			paddedRegData = new byte[packetLen];
			regData.CopyTo( paddedRegData, 0 );
			pu.addBA( encriptar( paddedRegData ) );

			Array.Resize<byte>( ref cmd, pu.getCursor( ) );
			// Set before sendLogin so the reply goes to the login branch of
			// conexion_evPacketReceived.
			estado = Estados.Login;

            conexion.sendLogin(cmd, backupServerAddress);
		}

		#endregion

		#region External Functions
		public void SetLang( int lid )
		{
			// Takes effect in the next login command.
			appLang = lid;
		}

		public void PostLogout( )
		{
			// Stops the transport without raising a lost event.
			conexion.disconnect( );
		}

		public void setNetPath( string netPath )
		{
			try
			{
				string cltKey;
				using ( System.IO.StreamReader f = new System.IO.StreamReader( netPath + @"\net.dll" ) )
				{
					// Only the first line is used, parsed as hex into claveServer; errors are
					// traced, not thrown.
					cltKey = f.ReadLine( );
					Diffie.String2Hex( cltKey, claveServer );
				}
			}
			catch ( Exception e )
			{
				AuxUtils.TENet2TraceSource.TraceEvent( System.Diagnostics.TraceEventType.Error, 0,
					"Ref: {0} Error setting net {1}", cRef, e );
			}
		}

		public void login( string user, string password, string serverAddress, string backupServerAddress, ushort serverPort, int appVersion, byte[] regData )
		{
            // After Start, a call is accepted only when regData[0] is 2; in Start the check
            // short-circuits and regData is not read.
            if (estado != Estados.Start && regData[0] != 2)
                throw new Exception("Invalid call to login");
            
			this.user = user;
			this.password = password;
			this.appVersion = appVersion;
			this.regData = regData;
			this.serverAddress = serverAddress;
            this.backupServerAddress = backupServerAddress;
			estado = Estados.Connecting;
            conexion.connect(serverAddress, serverPort);
		}

		public void sendPacket( byte[] data )
		{
			// The frame is 8 header bytes plus the data, padded to a multiple of 8; wantedLen
			// keeps the unpadded length for the receiver, so 5 bytes give 13, sent as 16.
			int packetLen = data.Length + 8;
			int wantedLen = packetLen;
			byte[] packet, encriptado;
			PacketUtil pu;
			if ( packetLen % 8 > 0 ) packetLen = ( packetLen / 8 + 1 ) * 8;
			packet = new byte[packetLen];
			encriptado = new byte[packetLen];
			pu = new PacketUtil( packet );
			pu.addInt( ( short ) wantedLen );
			// Numbering, encryption and hand-off happen under one lock so packets reach the
			// transport in outSeq order.
			lock ( seqLock )
			{
				pu.addLong( outSeq );
				pu.addBA( 8, data);
				Diffie.IEncrypt( packet, packetLen, claveSesion, 128, encriptado );
				outSeq++;
				conexion.sendPacket( encriptado );
			}
		}

		public string claSes4( )
		{
			// Returns the first four session-key bytes as text through Hex2Str.
			byte[] claSes4 = new byte[4];
			for ( int i = 0; i < 4; i++ )
			{
				claSes4[ i ] = claveSesion[ i ];
			}
			return AuxUtils.Hex2Str( claSes4 );
		}

		public byte[] encriptar( byte[] data )
		{
			// The output has the input's length; both callers in this class pad to a multiple of 8
			// first.
			byte[] encrp = new byte[data.Length];
			Diffie.IEncrypt( data, data.Length, claveSesion, 128, encrp );
			return encrp;
		}
		#endregion
  }
}
