/*
 * Keeps what every connection in the library shares: local and remote endpoints, state, direction,
 * SOCKS and web tunnel settings, and a buffer of incoming bytes left over after preprocessing. The
 * virtual connect, listen and processing methods here do no socket work. They only record the
 * direction and return 0 or true, and the abstract members leave all real socket work to
 * descendants. Endpoint setters only work while the state is issNotASocket or issInitialized.
 * UseSocks and UseWebTunneling switch each other off. PopFromCtlSocket reads single signal bytes
 * from a control socket, and the finalizer calls Close(false).
 */
using System;
using System.Net;
using System.Net.Sockets;

namespace MsgConnect
{
	public abstract class MCSocket
	{
		protected internal        bool              CloseRequest;
		/// <summary>
		/// Socket direction: incoming or outgoing
		/// </summary>
		protected internal        MCSocketDir       FDirection;
		protected internal        string            FLocalAddress;
		protected internal        int               FLocalPort;
		protected internal        string            FRemoteAddress;
		protected internal        int               FRemotePort;
		/// <summary>
		/// Set to MCSockConst.INVALID_SOCKET by the constructor. The managed socket used by
		/// PopFromCtlSocket and exposed by the Socket property is FSocket_net, which this class
		/// never assigns.
		/// </summary>
		protected internal        IntPtr            FSocket;
		protected internal        Socket            FSocket_net;
		protected internal        MCSocketState     FState;
		protected internal        bool              IsClient;
		/// <summary>
		/// Use SOCKS?
		/// </summary>
		protected                 bool              FUseSocks;
		/// <summary>
		/// SOCKS server name or IP address
		/// </summary>
		protected                 string            FSocksServer;
		/// <summary>
		/// SOCKS server port; initial value: 1080
		/// </summary>
		protected                 int               FSocksPort;
		/// <summary>
		/// SOCKS user code
		/// </summary>
		protected                 string            FSocksUserCode;
		/// <summary>
		/// SOCKS password
		/// </summary>
		protected                 string            FSocksPassword;
		/// <summary>
		/// SOCKS version; initial value: mcSocksV5
		/// </summary>
		protected                 MCSocksVersion    FSocksVersion;
		/// <summary>
		/// Specifies if socks authentication is used
		/// </summary>
		protected                 MCSocksAuthentication FSocksAuthentication;
		/// <summary>
		/// Specifies if address resolution is done by the SOCKS server or by the
		/// client directly - required for SOCKS v4.
		/// </summary>
		protected                 bool              FSocksResolveAddress;
		/// <summary>
		/// Use web tunneling?
		/// </summary>
		protected                 bool              FUseWebTunneling = false;
		/// <summary>
		/// Web tunnel server address
		/// </summary>
		protected                 string            FWebTunnelAddress;
		/// <summary>
		/// Web tunnel server port
		/// </summary>
		protected                 int               FWebTunnelPort;
		/// <summary>
		/// Starts with no proxy authentication. The user id and password below are only stored here
		/// and exposed through properties.
		/// </summary>
		protected                 MCWebTunnelAuthentication FWebTunnelAuthentication = MCWebTunnelAuthentication.wtaNoAuthentication;
		protected                 string            FWebTunnelUserId;
		protected                 string            FWebTunnelPassword;

		/// <summary>
		/// Data of packets whish have been scanned for SOCKS negotiation,
		/// but don't belong to the negotiation.
		/// SOCKS data may come in a single packet, without any additional data,
		/// so we have to scan incoming data for finishing SOCKS blocks, and
		/// the rest of incoming data is to be handed out on the next recv
		/// </summary>
		protected internal        IncomingBuf       FIncomingBuf;

		/// <summary>
		/// Data holds the bytes and Len counts how many at its start are valid. FIncomingBuf is a
		/// field, not a property, so descendants writing FIncomingBuf.Len or FIncomingBuf.Data
		/// change the stored struct in place rather than a copy.
		/// </summary>
		protected internal struct IncomingBuf // used by owned MCSocket descendants
		{
			/// <summary>
			/// Size of the array the constructor allocates.
			/// </summary>
			internal const int INITIALSIZE = 512;
			internal byte[]    Data;
			internal int       Len;
		}

		/// <summary>
		/// The issNotASocket state leaves the endpoint setters usable. SOCKS starts off on port
		/// 1080, version 5, with no authentication. Len 0 makes HasBufferedIncomingData false.
		/// FSocksResolveAddress and FWebTunnelPort keep their default values of false and 0.
		/// </summary>
		public MCSocket() : base()
		{
			FSocket         = MCSockConst.INVALID_SOCKET;
			FState          = MCSocketState.issNotASocket;
			FUseSocks       = false;
			FSocksPort      = 1080;
			FSocksUserCode  = null;
			FSocksPassword  = null;
			FSocksVersion   = MCSocksVersion.mcSocksV5;
			FSocksAuthentication = MCSocksAuthentication.saNoAuthentication;
			FIncomingBuf.Data  = new byte[IncomingBuf.INITIALSIZE];
			FIncomingBuf.Len   = 0;
		}

		~MCSocket()
		{
			// This runs during garbage collection. A descendant's Close may therefore run on the
			// finalizer thread, including for a socket that was never initialized.
			Close( false );
		}

		public abstract MCSocket Accept();

		/// <summary>
		/// Optional. Should add the Socket to multicast client group.
		/// </summary>
		public abstract int AddToMulticastCli( string BindAddress, byte TTL, bool Loop );

		/// <summary>
		/// Optional. Should add the Socket to multicast server group.
		/// </summary>
		public abstract int AddToMulticastSrv( string GroupAddress, string BindAddress );

		public virtual int AfterConnection( MCSocket CtlSocket, int Timeout )
		{
			// The base version does nothing and reports 0. Descendants override it for work after
			// the connection is made.
			return 0;
		} // AfterConnection

		public abstract int Bind();

		public virtual int AsyncConnect( MCSocket CtlSocket, int Timeout )
		{
			// The connect methods here only set the direction to isdOutgoing. An override that
			// does not call the base leaves Direction unchanged unless it sets FDirection itself.
			FDirection = MCSocketDir.isdOutgoing;
			return 0;
		} // AsyncConnect (MCSocket)

		public abstract void   Close( bool Forced );

		public virtual bool Connect()
		{
			FDirection = MCSocketDir.isdOutgoing;
			return true;
		} // Connect

		protected abstract MCSocket CreateAcceptingSocket();

		/// <summary>
		/// Resolves address in DNS if required.
		/// </summary>
		protected IPAddress ResolveAddr( string Address )
		{
			// Dns.Resolve throws a SocketException when the name cannot be resolved, so this
			// method never returns a value in that case.
			IPAddress[]            addressList = Dns.Resolve( Address ).AddressList;

			if( addressList.Length > 0 )
			{
				for( int i = 0; i < addressList.Length; i++ )
					if( addressList[i].AddressFamily == AddressFamily.InterNetwork )
						return addressList[i];

				return null;
			}
			else
				return null;
		} // ResolveAddr

		/// <summary>
		/// Performs connection on a socket with properly initialized parameters
		/// </summary>
		public virtual int ExtConnect( MCSocket CtlSocket, int Timeout )
		{
			FDirection = MCSocketDir.isdOutgoing;
			return 0;
		} // ExtConnect

		public abstract void FinishAsyncConnect();

		/// <summary>
		/// Finalizes winsock
		/// </summary>
		public static void FinalizeWinSock()
		{
		} // FinalizeWinSock

		/// <summary>
		/// Returns if the socket has received and already preprocessed (SOCKS
		/// or something like that) incoming data, available for receiving.
		/// </summary>
		public virtual bool HasBufferedIncomingData()
		{
			// This is true while bytes read during preprocessing are still waiting for the next
			// receive. It depends only on Len, not on the contents of Data.
			return FIncomingBuf.Len > 0;
		} // HasBufferedIncomingData

		/// <summary>
		/// Returns if the socket is holding outgoing data, which haven't been fully sent yet.
		/// </summary>
		public virtual bool HasBufferedOutgoingData()
		{
			// The base class never buffers outgoing bytes, so this is always false unless a
			// descendant overrides it.
			return false;
		} // HasBufferedOutgoingData

		/// <summary>
		/// Initializes the internal socket, allocating the actual socket.
		/// </summary>
		public int Init( MCSocketType SocketType )
		{
			// Passes true for AllocateSocket, so this overload always asks the descendant to
			// create the actual socket.
			return Init( SocketType, true );
		} // Init

		public abstract int Init( MCSocketType SocketType, bool AllocateSocket );

		/// <summary>
		/// Initializes winsock.
		/// </summary>
		public static void InitializeWinSock()
		{
			// Only sets the shared flag. No native startup call is made here, and FinalizeWinSock
			// does nothing.
			MCSockConst.WinsockInitialized = true;
		} // InitializeWinSock

		/// <summary>
		/// Tells the TCP socket to wait for an incoming connection
		/// (right now, we're supporting only TCP/IP sockets, no other)
		/// </summary>
		public virtual int Listen( int BackLog )
		{
			// Listen is the only base method that marks the direction as incoming.
			FDirection = MCSocketDir.isdIncoming;
			return 0;
		} // Listen
		public abstract int IntReceive( byte[] Data, int Offset, int DataLen, out int Received );
		public abstract int IntSend( byte[] Data, int Offset, int DataLen, out int Sent );

		/// <summary>
		/// Reads a single byte from the control socket and returns whether it was non-zero.
		/// </summary>
		public static bool PopFromCtlSocket( MCSocket CtlSocket )
		{
			// Set to 0 first so that if ReceiveFrom returns without filling it, the method returns
			// false.
			byte[]                 buf = new byte[1];
			buf[0] = 0;
			// ReceiveFrom needs a ref endpoint. This is an IPv4 "any" endpoint, and the sender's
			// address written back into it is thrown away.
			EndPoint               remote = new IPEndPoint( 0L, 0 );

			// The byte count returned is ignored. On a blocking socket this call waits until a
			// byte arrives. A null CtlSocket or a null Socket on it throws NullReferenceException.
			// Example: receiving the byte 1 gives true, and receiving 0 gives false.
			CtlSocket.Socket.ReceiveFrom( buf, 1, SocketFlags.None, ref remote );
			return buf[0] != 0;
		} // PopFromCtlSocket

		public virtual bool PreprocessIncomingData()
		{
			// The base class does no preprocessing and always reports success. The same holds for
			// PostprocessOutgoingData.
			return true;
		} // PreprocessIncomingData

		public virtual bool PostprocessOutgoingData()
		{
			return true;
		} // PostprocessOutgoingData

		/// <summary>
		/// Receives data from a socket. This is the method of the internal implementation.
		/// </summary>
		public abstract int Receive( byte[] Data, int Offset, int DataLen, out int Received );
		public abstract int ReceiveFrom( byte[] Data, int DataLen, out int Received, out string RemoteAddress, out int RemotePort );

		/// <summary>
		/// Queue the recently received data (but the whole packet, with all the headers) back into the input queue instead of creating new buffer
		/// </summary>
		public abstract void ReturnData( byte[] Data, int Offset, int DataLen );

		/// <summary>
		/// Sets the socket option Reuse Address
		/// </summary>
		public abstract int ReusePort();

		/// <summary>
		/// Sends data from a socket. This is the method of the internal implementation.
		/// </summary>
		public abstract int Send( byte[] Data, int Offset, int DataLen, out int Sent );
		public abstract int SendTo( byte[] Data, int DataLen, out int Sent, string RemoteAddress, int RemotePort );

		/// <summary>
		/// Starts an asynchrononous connect. 
		/// </summary>
		public virtual int StartAsyncConnect()
		{
			FDirection = MCSocketDir.isdOutgoing;
			return 0;
		} // StartAsyncConnect

		/// <summary>
		/// Establishes a synchronous connection.
		/// </summary>
		public virtual int SyncConnect()
		{
			FDirection = MCSocketDir.isdOutgoing;
			return 0;
		} // SyncConnect

		/// <summary>
		/// Returns socket direction (incoming or outgoing)
		/// </summary>
		public MCSocketDir Direction
		{
			get { return FDirection; }
		}

		/// <summary>
		/// Returns internal .NET Socket class.
		/// </summary>
		public Socket Socket
		{
			// This may be null until a descendant assigns FSocket_net.
			get { return FSocket_net; }
		}

		/// <summary>
		/// Socket state (one of mcscXXX constants)
		/// </summary>
		public MCSocketState State
		{
			get { return FState; }
		}

		/// <summary>
		/// Local address
		/// </summary>
		public string LocalAddress
		{
			get 
			{
				if( FLocalAddress == null )
					return string.Copy( "0.0.0.0" );

				return FLocalAddress;
			}
			set
			{
				// Endpoint changes are allowed only in the issNotASocket and issInitialized
				// states. In any later state, this setter and the three setters below throw
				// MCError(MCError.WrongSocketState), and the field stays unchanged.
				if( ( FState != MCSocketState.issNotASocket ) && ( FState != MCSocketState.issInitialized ) )
					throw new MCError( MCError.WrongSocketState );

				FLocalAddress = value;
			}
		}

		/// <summary>
		/// LocalPort
		/// </summary>
		public int LocalPort
		{
			get { return FLocalPort; }
			set
			{
				if( ( FState != MCSocketState.issNotASocket ) && ( FState != MCSocketState.issInitialized ) )
					throw new MCError( MCError.WrongSocketState );

				FLocalPort = value;
			}
		}

		/// <summary>
		/// RemoteAddress
		/// </summary>
		public string RemoteAddress
		{
			// Unlike LocalAddress, this returns null when no remote address has been set.
			get { return FRemoteAddress; }
			set
			{
				if( ( FState != MCSocketState.issNotASocket ) && ( FState != MCSocketState.issInitialized ) )
					throw new MCError( MCError.WrongSocketState );

				FRemoteAddress = value;
			}
		}

		/// <summary>
		/// RemotePort
		/// </summary>
		public int RemotePort
		{
			get { return FRemotePort; }
			set 
			{
				if( ( FState != MCSocketState.issNotASocket ) && ( FState != MCSocketState.issInitialized ) )
					throw new MCError( MCError.WrongSocketState );

				FRemotePort = value;
			}
		}

		[System.ComponentModel.Description( "Defines if the SOCKS proxy should be used" )]
		public bool UseSocks
		{
			get { return FUseSocks; }
			set
			{ 
				FUseSocks = value;
				// Turning SOCKS on calls the UseWebTunneling setter with false. That setter does
				// not call back here because its value is false. Turning SOCKS off leaves web
				// tunneling as it is.
				if( value )
					UseWebTunneling = false;
			}
		}

		[System.ComponentModel.Description( "Specifies the address of SOCKS server" )]
		public string SocksServer
		{
			get { return FSocksServer; }
			set { FSocksServer = value; }
		}

		[System.ComponentModel.Description( "Specifies the port of SOCKS server" )]
		public int SocksPort
		{
			get { return FSocksPort; }
			// In the default unchecked context, the ushort cast wraps values outside 0 to 65535.
			// For example, 70000 becomes 70000 - 65536 = 4464, and -1 becomes 65535.
			set { FSocksPort = (ushort)value; }
		}

		[System.ComponentModel.Description( "User name for SOCKS authentication" )]
		public string SocksUserCode
		{
			get { return FSocksUserCode; }
			set { FSocksUserCode = value; }
		}

		[System.ComponentModel.Description( "Password for SOCKS authentication" )]
		public string SocksPassword
		{
			get { return FSocksPassword; }
			set { FSocksPassword = value; }
		}

		[System.ComponentModel.Description( "SOCKS version" )]
		public MCSocksVersion SocksVersion
		{
			get { return FSocksVersion; }
			set { FSocksVersion = value; }
		}

		[System.ComponentModel.Description( "Specifies if authentication is to be used" )]
		public MCSocksAuthentication SocksAuthentication
		{
			get { return FSocksAuthentication; }
			set { FSocksAuthentication = value; }
		}

		[System.ComponentModel.Description( "Defines if the address should be resolved or passed to SOCKS server for resolving" )]
		public bool SocksResolveAddress
		{
			get { return FSocksResolveAddress; }
			set { FSocksResolveAddress = value; }
		}

		[System.ComponentModel.Description( "Indicates whether web tunneling should be used." )]
		public bool UseWebTunneling
		{
			get { return FUseWebTunneling; }
			set {
				FUseWebTunneling = value;
				// This mirrors UseSocks. Turning tunneling on switches SOCKS off, and the chain
				// stops after one step because the nested call passes false.
				if( value )
					UseSocks = false;
			}
		}

		[System.ComponentModel.Description( "Specifies web tunneling proxy address." )]
		public string WebTunnelAddress
		{
			get { return FWebTunnelAddress; }
			set { FWebTunnelAddress = value; }
		}

		[System.ComponentModel.Description( "Specifies web tunneling proxy port." )]
		public int WebTunnelPort
		{
			get { return FWebTunnelPort; }
			// Unlike SocksPort, the value is stored as given, with no ushort wrapping.
			set { FWebTunnelPort = value; }
		}

		[System.ComponentModel.Description( "Indicates method of connection authentication on proxy." )]
		public MCWebTunnelAuthentication WebTunnelAuthentication
		{
			get { return FWebTunnelAuthentication; }
			set { FWebTunnelAuthentication = value; }
		}

		[System.ComponentModel.Description( "Specifies proxy user id." )]
		public string WebTunnelUserId
		{
			get { return FWebTunnelUserId; }
			set { FWebTunnelUserId = value; }
		}

		[System.ComponentModel.Description( "Specifies proxy user id." )]
		public string WebTunnelPassword
		{
			get { return FWebTunnelPassword; }
			set { FWebTunnelPassword = value; }
		}
	}
}
