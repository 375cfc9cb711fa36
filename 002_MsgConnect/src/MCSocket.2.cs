using System;
using System.Net.Sockets;

namespace MsgConnect
{
	/// <summary>
	/// A generic socket class that is a parent to other socket classes
	///like the MCTCPSocket and the MCUDPSocket classes.
	///</summary>
	public abstract class MCSocket
	{
		protected internal IntPtr FSocket;
		protected internal MCSocketDir FDirection;
		protected internal MCSocketState FState;
		protected internal string FLocalAddress;
		protected internal int FLocalPort;
		protected internal string FRemoteAddress;
		protected internal int FRemotePort;
		protected internal bool CloseRequest;
		protected internal bool IsClient;

		/// <summary>
		/// Contains 'an underlying socket'. This socket is a managed (e.g. .NET) object,
		/// and may be more easily utilized than the unmanaged SocketHandle object
		/// </summary>
		protected internal System.Net.Sockets.Socket FSocket_net;

		/// <summary>
		/// initializes the MCSocket class.
		/// </summary>
		public MCSocket()
		{
			FSocket=MCSockConst.INVALID_SOCKET;
			FState=MCSocketState.issNotASocket;
		}

		/// <summary>
		/// A destructor that closes the socket when necessary.
		/// </summary>
		~MCSocket()
		{
			Close(false);
		}

		/// <summary>
		/// Direction of the communication - will be one of Incoming/Outgoing/Unassigned (see MCSocketDir type).
		/// </summary>
		public MCSocketDir Direction 
		{
			get 
			{
				return FDirection; 
			}
		}


		/// <summary>
		/// Accepts an incoming connection and returns the socket for it.
		/// </summary>
		public abstract MCSocket Accept();

		public virtual int AfterConnection()
		{
			return 0;
		}

		/// <summary>
		/// Assigns a local address (by name, if available, or dotted quad IP) and port
		/// for this machine within the associated socket object. This method must be called
		/// before calling the Connect() or Listen() methods.
		/// </summary>
		/// <returns></returns>
		public abstract int Bind();

		/// <summary>
		/// Closes this socket.
		/// </summary>
		/// <param name="Forced">Forced flag - if set to true, this closes immediately,
		///otherwise waits until all data transfer)</param>
		public virtual void Close(bool Forced) 
		{
		}

		/// <summary>
		/// Connects this socket to a remote machine on a predetermined port. Before a machine
		///can connect to this socket, it must call the Listen() method to have the machine
		/// listen for incoming connection requests.
		/// </summary>
		/// <returns></returns>
		public virtual int Connect()
		{
			FDirection = MCSocketDir.isdOutgoing;
			return 0;
		}

		/// <summary>
		/// Returns an 'underlying socket' - a managed (.NET) object holding the socket.
		///May be more easily utilized then pointer-based sockets.
		///If the socket is null or is closed, this will return null.
		/// </summary>
		public System.Net.Sockets.Socket Socket 
		{
			get 
			{
				return FSocket_net; 
			}
		}

		/// <summary>
		/// Returns the current state of this socket - either issNotASocket, issClosed,
		///issInitialzied, issListenning, issConnected or issAcceptable (see MCSocketState type).
		/// </summary>
		public MCSocketState State 
		{
			get 
			{
				return FState; 
			}
		}


		/// <summary>
		/// Sends data across the socket.
		/// </summary>
		/// <param name="Data"></param>
		/// <param name="Offset"></param>
		/// <param name="DataLen"></param>
		/// <param name="Sent"></param>
		/// <returns>socket error</returns>
		public abstract int Send(byte[] Data, int Offset, int DataLen, out int Sent);

		/// <summary>
		/// Receives data from the socket.
		/// </summary>
		/// <param name="Data"></param>
		/// <param name="Offset"></param>
		/// <param name="DataLen"></param>
		/// <param name="Received"></param>
		/// <returns></returns>
		public abstract int Receive(byte[] Data, int Offset, int DataLen, out int Received);

		/// <summary>
		/// Sends data, additionally specifying the remote address the data is to.
		/// </summary>
		/// <param name="Data"></param>
		/// <param name="DataLen"></param>
		/// <param name="Sent"></param>
		/// <param name="RemoteAddress"></param>
		/// <param name="RemotePort"></param>
		/// <returns></returns>
		public abstract int SendTo(byte[] Data, int DataLen, out int Sent, string RemoteAddress, int RemotePort);

		/// <summary>
		/// Receives data and obtains the remote address that sent the data.
		/// </summary>
		/// <param name="Data"></param>
		/// <param name="DataLen"></param>
		/// <param name="Received"></param>
		/// <param name="RemoteAddress"></param>
		/// <param name="RemotePort"></param>
		/// <returns></returns>
		public abstract int ReceiveFrom(byte[] Data, int DataLen, out int Received, out string RemoteAddress, out int RemotePort);

		/// <summary>
		/// Called on startup of the Winsock dll library to initialize the Winsock service.
		/// Usually operated internally after an MCSocket object is created.
		/// </summary>
		public static void InitializeWinSock()
		{
			MCSockConst.WinsockInitialized = true;
		}

		public static void FinalizeWinSock()
		{
			if (MCSockConst.WinsockInitialized) return;
		}

		/// <summary>
		/// Associates a socket with a network protocol and typical transport service
		///by creating a socket of a given type.
		/// </summary>
		/// <param name="SocketType"></param>
		/// <returns>Socket error</returns>
		public abstract int Init(MCSocketType SocketType);

		/// <summary>
		/// Readies this socket for receiving connections from other machines on the
		/// port to which the socket was bound. Usually called on Listen() method.
		/// </summary>
		/// <param name="BackLog"></param>
		/// <returns></returns>
		public virtual int Listen(int BackLog)
		{
			FDirection = MCSocketDir.isdIncoming;
			return 0;
		}

		/// <summary>
		/// Similar to the Host property. When a socket is connected and
		///operational, the LocalAddress property is set to the name or
		///or the dotted-quad IP address of the local machine.
		/// </summary>
		public string LocalAddress
		{
			get
			{
				return FLocalAddress;
			}
			set 
			{
				if (FState!=MCSocketState.issNotASocket && FState!=MCSocketState.issInitialized) 
					throw new MCError(202);
				FLocalAddress=value;
			}
		}

		/// <summary>
		/// Similar to the Port property. When a socket is con
		/// nected and operational, the LocalPort 
		/// property is set to the number of the local port being used. 
		/// </summary>
		public int LocalPort
		{
			get
			{
				return FLocalPort;
			}
			set 
			{
				if (FState!=MCSocketState.issNotASocket && FState!=MCSocketState.issInitialized) 
					throw new MCError(202);
				FLocalPort=value;
			}
		}


		// -------------------------------------------------------------------------


		/// <summary>
		/// Similar to the Host property. When a socket is connected
		///and operational, the RemoteAddress property is set
		///to the name or the dotted-quad IP address of the remote machine.
		/// </summary>
		public string RemoteAddress
		{
			get
			{
				return FRemoteAddress;
			}
			set
			{
				if (FState!=MCSocketState.issNotASocket && FState!=MCSocketState.issInitialized) 
					throw new MCError(202);
				FRemoteAddress=value;
			}
		}
		

		/// <summary>
		/// Similar to the Port property. When a socket is connected and
		/// operational, the RemotePort property is set to the number
		/// of the remote port being used.
		/// </summary>
		public int RemotePort
		{
			get
			{
				return FRemotePort;
			}
			set
			{
				if (FState!=MCSocketState.issNotASocket && FState!=MCSocketState.issInitialized) 
					throw new MCError(202);
				FRemotePort=value;
			}
		}

	}
}
