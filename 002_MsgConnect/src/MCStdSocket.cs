/*
 * Wraps a .NET Socket behind the MCSocket API and drives FState from issNotASocket through
 * issInitializing and issInitialized to issBound, issListening or issConnected. Init creates the
 * .NET socket; Bind and SyncConnect call it lazily, and Listen binds if needed. Accept and
 * CreateAcceptingSocket produce new instances of the same runtime type. Receive drains a byte
 * cache before touching the network, and ReturnData pushes bytes back to the front of that cache,
 * so they are read again first. Socket errors mostly come back as SocketException error codes,
 * while wrong states and unresolvable hosts throw MCError.
 */
using System;
using System.Net.Sockets;
using System.Net;

namespace MsgConnect
{
	// Standard .NET socket style

	public class MCStdSocket: MCSocket
	{
		/// <summary>
		/// Endpoint recorded by Bind (the local one, as built before binding, so a zero port stays
		/// zero here) or by SyncConnect (the remote one); InAddr exposes it.
		/// </summary>
		protected internal IPEndPoint FAddr = null;

		public MCStdSocket()
		{
		}
	
		public override MCSocket Accept()
		{
			// Only a listening socket may accept; any other state throws MCERR_WRONGSKTSTATE.
			if (State != MCSocketState.issListening)
				throw new MCError((int)MCGenErrors.MCERR_WRONGSKTSTATE);
			try
			{
				Socket NewSkt = FSocket_net.Accept();
				if (NewSkt != null)
				{
					// Activator builds the new socket with the listener's runtime type, so
					// subclasses accept instances of themselves; this requires a public
					// parameterless constructor.
					MCSocket Socket = (MCSocket)Activator.CreateInstance(this.GetType());
					Socket.FSocket_net = NewSkt;
					// The raw handle is copied so that checks against INVALID_SOCKET see the
					// accepted socket as allocated.
					Socket.FSocket = NewSkt.Handle;
					Socket.FDirection = MCSocketDir.isdIncoming;
					Socket.FRemotePort = ((IPEndPoint)NewSkt.RemoteEndPoint).Port;
					Socket.RemoteAddress = ((IPEndPoint)NewSkt.RemoteEndPoint).Address.ToString();
					try
					{
						if (NewSkt.LocalEndPoint != null)
						{
							Socket.LocalPort = ((IPEndPoint)NewSkt.LocalEndPoint).Port;
							Socket.LocalAddress = ((IPEndPoint)NewSkt.LocalEndPoint).Address.ToString();
						}
						else
						{
							Socket.LocalPort = 0;
							Socket.LocalAddress = ""; 
						}

					}
					catch (Exception)
					{
						// If reading the accepted socket's local endpoint throws, the listener's
						// own local address and port are used instead.
						Socket.LocalPort = this.LocalPort;
						Socket.LocalAddress = this.LocalAddress;
					}
					// The state goes straight to issConnected without Init, which lets Send and
					// Receive accept this socket at once.
					Socket.FState = MCSocketState.issConnected;
					return Socket;
				}
				else
					return null;
			}
			catch (SocketException)
			{
				// A socket error or a closed listener makes Accept return null instead of
				// throwing.
				return null;
			} 
			catch (ObjectDisposedException)
			{
				return null;
			}
		}

		public override Int32 Bind()
		{
			// The socket is created on demand when no handle exists, and a failed Init throws
			// MCERR_SOCKCREATEFAILED. A socket that is already bound, listening or connected fails
			// the next check.
			if (FSocket == MCSockConst.INVALID_SOCKET && Init(MCSocketType.istStream) != (Int32)MCGenErrors.MCERR_OK)
				throw new MCError((Int32)MCGenErrors.MCERR_SOCKCREATEFAILED);
			if (State != MCSocketState.issInitialized)
				throw new MCError((Int32)MCGenErrors.MCERR_WRONGSKTSTATE);

			try
			{
				IPAddress LocalIP;
				try
				{
					// LocalAddress is first tried as a literal IP. A FormatException means it is a
					// host name, which is resolved through DNS, taking the first address.
					LocalIP = IPAddress.Parse(this.LocalAddress);
				}
				catch (FormatException)
				{
					// need to get host
					LocalIP = Dns.Resolve(this.LocalAddress).AddressList[0];
				}

				IPEndPoint LocalPoint = new IPEndPoint(LocalIP, this.LocalPort);
				FAddr = LocalPoint;

				try
				{
					FSocket_net.Bind(LocalPoint);
					// we bound socket to 0.0.0.0 with free port,
					// so we must obtain again bound addr:port
					if (LocalIP.Address == 0 || this.LocalPort == 0)
					{
						this.FLocalPort = ((IPEndPoint)FSocket_net.LocalEndPoint).Port;
						this.FLocalAddress = ((IPEndPoint)FSocket_net.LocalEndPoint).Address.ToString();
					}
					FState = MCSocketState.issBound;
					return (Int32)MCGenErrors.MCERR_OK;
				}
				catch (SocketException Ex)
				{
					// A failed bind returns the socket error code and leaves the state at
					// issInitialized.
					return Ex.ErrorCode;
				}
				catch (ObjectDisposedException)
				{
					return -1;
				} 
				catch (ArgumentNullException)
				{
					return -1;
				}
			}
			catch (SocketException)
			{
				// Only DNS resolution can raise a SocketException out here, because Bind's own are
				// caught inside; it is mapped to MCERR_HOSTRESOLVFAILED.
				throw new MCError((Int32)MCGenErrors.MCERR_HOSTRESOLVFAILED);
			} 
			catch (ArgumentNullException)
			{
				return -1;
			}
		}

		public override void Close(bool Forced)
		{
			if (FSocket_net != null)
			{
				// A graceful shutdown of both directions runs only for a non-forced close of a
				// connected socket. A forced close drops the connection directly.
				if (!Forced && FSocket_net.Connected)
					FSocket_net.Shutdown(SocketShutdown.Both);
				FSocket_net.Close();
				FSocket = MCSockConst.INVALID_SOCKET;
				// Resetting to issNotASocket lets Init run again, since Init refuses any other
				// state.
				FState = MCSocketState.issNotASocket;
			} // socket is NULL yet - can't close it
			else
			{
				// With no .NET socket and any state other than issInitializing, Close does
				// nothing.
				if (FState == MCSocketState.issInitializing)
				{
					// socket is in init thread, let's tell it to close itself
					CloseRequest = true;
				}
			}
		}

		public override Int32 SyncConnect()
		{
			IPEndPoint RemoteEP = null;
			IPAddress IPAddr = null;

			base.SyncConnect();
			
			// Creation works the same lazy way as in Bind. A bound socket fails the issInitialized
			// check, so a client cannot connect from a specific bound local address here.
			if (FSocket == MCSockConst.INVALID_SOCKET && Init(MCSocketType.istStream) != (Int32)MCGenErrors.MCERR_OK)
				throw new MCError((Int32)MCGenErrors.MCERR_SOCKCREATEFAILED);
			if (State != MCSocketState.issInitialized)
				throw new  MCError((Int32)MCGenErrors.MCERR_WRONGSKTSTATE);

			try
			{
				// A literal IP parses directly. A FormatException leaves IPAddr null, so the next
				// block falls back to DNS.
				IPAddr = IPAddress.Parse(RemoteAddress);
			}
			catch (FormatException)
			{
				// need a lookup
			}

			try
			{
				if (IPAddr == null)
					IPAddr = Dns.Resolve(RemoteAddress).AddressList[0];
			}
			catch (SocketException)
			{
				// An unresolvable host name throws instead of returning an error code.
				throw new MCError((Int32)MCGenErrors.MCERR_HOSTRESOLVFAILED);
			}

			RemoteEP = new IPEndPoint(IPAddr, RemotePort);
			FAddr = new IPEndPoint(IPAddr, RemotePort);
			{
				try
				{
					FSocket_net.Connect(RemoteEP);
					if (LocalAddress == "" || LocalPort == 0)
					{
						FLocalAddress = RemoteEP.Address.ToString();
						FLocalPort = RemoteEP.Port;
					}

					FState = MCSocketState.issConnected;
					return (Int32)MCGenErrors.MCERR_OK;
				}
				catch (SocketException Ex)
				{
					// A failed connect returns the socket error code and leaves the state at
					// issInitialized.
					return Ex.ErrorCode;
				}
			}
		}

		public override Int32 Init(MCSocketType MCSocketType, bool AllocateSocket)
		{
			// Init is valid only on a socket that does not exist yet.
			if (State != MCSocketState.issNotASocket)
				throw new MCError((Int32)MCGenErrors.MCERR_WRONGSKTSTATE);

			if (!AllocateSocket)
			{
				// the .NET socket is already assigned (e.g. accepted)
				FState = MCSocketState.issInitialized;
				return (Int32)MCGenErrors.MCERR_OK;
			}

			// While in issInitializing, FSocket_net may still be null, which is the window in
			// which Close sets CloseRequest instead of closing.
			FState = MCSocketState.issInitializing;
			try
			{
				// note that MCSocket basic init code executes first thus specifying
				// datagram or stream mode; then here we just refer to the current
				// setting to create our lower-level NET socket
				FSocket_net = new Socket(AddressFamily.InterNetwork,
					(SocketType)MCSockConst.SocketTypes[(int)MCSocketType],
					ProtocolType.IP);
				FSocket = FSocket_net.Handle;
				FState = MCSocketState.issInitialized;
				// A close requested during creation is honored now: the new socket is closed, the
				// handle is invalidated and the state returns to issNotASocket. MCERR_OK is still
				// returned in this case.
				if (this.CloseRequest)
				{
					this.CloseRequest = false;
					// inform bound library that there's no socket anymore!
					FState = MCSocketState.issNotASocket;
					FSocket_net.Close();
					FSocket = MCSockConst.INVALID_SOCKET;
				}

				return (Int32)MCGenErrors.MCERR_OK;
			}
			catch (SocketException Ex)
			{
				int rtn;
				// The creation error code is returned. A pending CloseRequest is consumed and
				// resets the state to issNotASocket.
				rtn = Ex.ErrorCode;
				if (this.CloseRequest)
				{
					this.CloseRequest = false;
					FState = MCSocketState.issNotASocket;
					FSocket = MCSockConst.INVALID_SOCKET;
				}
				return rtn;
			}
		}

		public override Int32 Listen(int BackLog)
		{
			base.Listen(BackLog);
			if (FSocket == MCSockConst.INVALID_SOCKET)
				throw new MCError((Int32)MCGenErrors.MCERR_SOCKCREATEFAILED);
			// An initialized but unbound socket is bound here with its current LocalAddress and
			// LocalPort, and a bind error code is returned as is.
			if (State != MCSocketState.issBound)
			{
				if (State != MCSocketState.issInitialized)
					throw new MCError((Int32)MCGenErrors.MCERR_WRONGSKTSTATE);
				Int32 rslt = Bind();
				if (rslt != (Int32)MCGenErrors.MCERR_OK)
					return rslt;
			}

			// don't allow more than 5 pending connections
			if (BackLog > MCSockConst.SOMAXCONN)
				BackLog = MCSockConst.SOMAXCONN;

			try
			{
				FSocket_net.Listen(BackLog);
				FState = MCSocketState.issListening;
				return (Int32)MCGenErrors.MCERR_OK;
			}
			catch (SocketException SktEx)
			{
				return SktEx.ErrorCode;
			}
		}

		// adds specified data to the cache
		public override void ReturnData(byte[] Data, Int32 Offset, Int32 DataLen)
		{
			// Pushes bytes back in front of the cached data. For example, with Data of length 4
			// holding Len 3 bytes [a b c], returning [x y] gives AvailSpace 1 < 2. The array grows
			// to 4+2-1 = 5, x y land at index 0, a b c follow at index 2, and Len becomes 5. A
			// null cache array throws MCERR_WRONGSKTSTATE.
			if (FIncomingBuf.Data != null)
			{
				long AvailSpace;
				AvailSpace = FIncomingBuf.Data.Length - FIncomingBuf.Len;
				if (AvailSpace < DataLen)
				{
					// extend buffer
					byte[] NewData = new byte[(FIncomingBuf.Data.Length + DataLen - AvailSpace)];
					FIncomingBuf.Data.CopyTo(NewData, 0);
					FIncomingBuf.Data = null;
					FIncomingBuf.Data = NewData;
				}
				// The cached bytes are saved first because copying the returned data to index 0
				// would otherwise overwrite them before they are moved behind it.
				byte[] SaveData = new byte[FIncomingBuf.Len];
				if (FIncomingBuf.Len != 0)
					Array.Copy(FIncomingBuf.Data, 0, SaveData, 0, FIncomingBuf.Len);
				if (DataLen != 0)
					Array.Copy(Data, Offset, FIncomingBuf.Data, 0, DataLen);
				if (SaveData.Length != 0)
					Array.Copy(SaveData, 0, FIncomingBuf.Data, DataLen, SaveData.Length);
				SaveData = null;
				FIncomingBuf.Len += DataLen;
			}
			else
				throw new MCError((Int32)MCGenErrors.MCERR_WRONGSKTSTATE);
		}

		// returns true if there is data in the cache
		public bool IsCachedData()
		{
			return FIncomingBuf.Len != 0;
		}

		public override Int32 Receive(byte[] Data, Int32 Offset, Int32 DataLen, out Int32 Received)
		{
			// When the cache holds anything, only the cache serves this call, even if DataLen is
			// larger. For example, cache Len 5 and DataLen 2 gives Received 2, and the other 3
			// bytes shift to the front with Len 3.
			if (FIncomingBuf.Len != 0)
			{
				// some data in cache, consuming it
				Received = (DataLen < FIncomingBuf.Len) ? DataLen : FIncomingBuf.Len;
				Array.Copy(FIncomingBuf.Data, 0, Data, Offset, Received);
				if (Received != FIncomingBuf.Len)
				{
					// remaining portion of the data
					int LeftInCache = FIncomingBuf.Len - Received;
					byte[] TempDataHolder = new byte[LeftInCache];
					Array.Copy(FIncomingBuf.Data, Received, TempDataHolder, 0, LeftInCache);
					Array.Copy(TempDataHolder, 0, FIncomingBuf.Data, 0, LeftInCache);
					TempDataHolder = null;
					FIncomingBuf.Len = LeftInCache;
				}
				else
				{
					// cache is empty now
					FIncomingBuf.Len = 0;
				}
				return (Int32)MCGenErrors.MCERR_OK;
			}
			else
			// no cached data, read from socket
			{
				// The cache branch works in any state, but reading from the network needs
				// issConnected.
				if (State != MCSocketState.issConnected)
					throw new MCError((Int32)MCGenErrors.MCERR_WRONGSKTSTATE);
				try
				{
					// A Received of 0 from a .NET stream socket means the peer closed the
					// connection.
					Received = FSocket_net.Receive(Data, Offset, DataLen, SocketFlags.None);
					return (Int32)MCGenErrors.MCERR_OK;
				}
				catch (Exception)
				{
					Received = 0;
					return (Int32)MCGenErrors.MCERR_OK;  // however, eats remaining exceptions!!!
				}
			}
		}

		public override Int32 ReceiveFrom(byte[] Data, Int32 DataLen, out Int32 Received,
			out string RemoteAddress, out Int32 RemotePort)
		{
			RemoteAddress = null;
			RemotePort = 0;
			// A connected socket goes through Receive, so cached bytes come first, and it reports
			// the stored remote address and port.
			if (State == MCSocketState.issConnected)
			{
				// this socket is TCP - call receive()
				int rslt = Receive(Data, 0, DataLen, out Received);
				RemoteAddress = FRemoteAddress;
				RemotePort = FRemotePort;
				return rslt;
			}
			else
			{
				// Datagram reception needs issBound.
				if (State != MCSocketState.issBound) 
					// this socket is partially configured UDP
					// or client socket - error!
					throw new MCError((Int32)MCGenErrors.MCERR_WRONGSKTSTATE); 
				IPEndPoint LocalIPEndPoint = new IPEndPoint(IPAddress.Any, 0); 
				EndPoint RemoteIPEndPoint = (EndPoint)LocalIPEndPoint; 
				try 
				{ 
					// ReceiveFrom overwrites RemoteIPEndPoint with the sender, whose port and
					// address are read back below.
					Received = FSocket_net.ReceiveFrom(Data, DataLen, SocketFlags.None, ref RemoteIPEndPoint); 
					RemotePort = ((IPEndPoint)RemoteIPEndPoint).Port; 
					RemoteAddress = ((IPEndPoint)RemoteIPEndPoint).Address.ToString(); 
					return (Int32)MCGenErrors.MCERR_OK; 
				}
				catch (SocketException Ex) 
				{ 
					Received = 0; 
					return Ex.ErrorCode;
				}
			}
		}

		public override Int32 Send(byte[] Data, Int32 Offset, Int32 DataLen, out Int32 Sent)
		{
			if (State != MCSocketState.issConnected)
				throw new MCError((Int32)MCGenErrors.MCERR_WRONGSKTSTATE);

			try
			{
				// Sent can be less than DataLen. The job's SendData rewinds its stream by the
				// difference.
				Sent = FSocket_net.Send(Data, Offset, DataLen, SocketFlags.None);
				return (Int32)MCGenErrors.MCERR_OK;
			}
			catch (SocketException Ex)
			{
				Sent = 0;
				return Ex.ErrorCode;
			}
		}

		public override Int32 SendTo(byte[] Data, Int32 DataLen, out Int32 Sent,
			string RemoteAddress, Int32 RemotePort)
		{
			// A connected socket ignores the address arguments and sends on its connection.
			if (State == MCSocketState.issConnected)
			{
				// protocol is TCP - call ordinal send() 
				return Send(Data, 0, DataLen, out Sent);
			}
			
			IPEndPoint RemoteIPEndPoint;
			// Only the exact broadcast literal skips DNS. Every other string, IP literals
			// included, goes through Dns.Resolve and uses its first address.
			if (RemoteAddress != "255.255.255.255")
			{
				try
				{
					// resolve the address, then send to it
					IPAddress IPAddr = Dns.Resolve(RemoteAddress).AddressList[0];
					RemoteIPEndPoint = new IPEndPoint(IPAddr, RemotePort); 
				} 
				catch (SocketException) 
				{ 
					throw new MCError((Int32)MCGenErrors.MCERR_HOSTRESOLVFAILED); 
				} 
			} 
			else 
			{ 
				// broadcast
				RemoteIPEndPoint = new IPEndPoint(IPAddress.Broadcast, RemotePort); 
			}

			// do send
			try
			{
				// if our socket was not bound, LocalPort/LocalAddress were
				// auto-assigned by the provider - so obtain them after sending
				Sent = FSocket_net.SendTo(Data, DataLen, SocketFlags.None, RemoteIPEndPoint);
				// A bound socket keeps the addresses it already recorded.
				if (FState == MCSocketState.issInitialized)
				{
						FLocalPort = ((IPEndPoint)FSocket_net.LocalEndPoint).Port;
						FLocalAddress = ((IPEndPoint)FSocket_net.LocalEndPoint).Address.ToString();
				}
				return (Int32)MCGenErrors.MCERR_OK;
			}
			catch (SocketException Ex)
			{
				Sent = 0;
				return Ex.ErrorCode;
			}
		}

		protected override MCSocket CreateAcceptingSocket()
		{
			// The result has the same runtime type as this socket, which needs a public
			// parameterless constructor.
			return (MCSocket)Activator.CreateInstance(this.GetType());
		}

		public override void FinishAsyncConnect()
		{
			// If the .NET socket is missing or not yet connected, the state is left unchanged.
			if (FSocket_net != null && FSocket_net.Connected)
				FState = MCSocketState.issConnected;
		}

		// reads from the socket itself, bypassing the cache
		public override Int32 IntReceive(byte[] Data, Int32 Offset, Int32 DataLen, out Int32 Received)
		{
			// Unlike Receive, this checks no state and returns SocketException codes instead of
			// hiding them.
			try
			{
				Received = FSocket_net.Receive(Data, Offset, DataLen, SocketFlags.None);
				return (Int32)MCGenErrors.MCERR_OK;
			}
			catch (SocketException Ex)
			{
				Received = 0;
				return Ex.ErrorCode;
			}
		}

		public override Int32 IntSend(byte[] Data, Int32 Offset, Int32 DataLen, out Int32 Sent)
		{
			// Unlike Send, this checks no state before writing.
			try
			{
				Sent = FSocket_net.Send(Data, Offset, DataLen, SocketFlags.None);
				return (Int32)MCGenErrors.MCERR_OK;
			}
			catch (SocketException Ex)
			{
				Sent = 0;
				return Ex.ErrorCode;
			}
		}

		public override Int32 ReusePort()
		{
			try
			{
				// SO_REUSEADDR affects only a later Bind, so this must run before binding.
				FSocket_net.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
				return (Int32)MCGenErrors.MCERR_OK;
			}
			catch (SocketException Ex)
			{
				return Ex.ErrorCode;
			}
		}

		// joins the group on the given local interface (any, if none given)
		public override Int32 AddToMulticastSrv(string GroupAddress, string BindAddress)
		{
			try
			{
				// A null or empty BindAddress joins on any interface. Both addresses must be IP
				// literals, since no DNS lookup is made, and a malformed one throws
				// MCERR_HOSTRESOLVFAILED.
				IPAddress LocalIP = (BindAddress == null || BindAddress == "") ? IPAddress.Any : IPAddress.Parse(BindAddress);
				FSocket_net.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership,
					new MulticastOption(IPAddress.Parse(GroupAddress), LocalIP));
				return (Int32)MCGenErrors.MCERR_OK;
			}
			catch (FormatException)
			{
				throw new MCError((Int32)MCGenErrors.MCERR_HOSTRESOLVFAILED);
			}
			catch (SocketException Ex)
			{
				return Ex.ErrorCode;
			}
		}

		// sets time-to-live and loopback of the multicast datagrams this socket sends
		public override Int32 AddToMulticastCli(string BindAddress, byte TTL, bool Loop)
		{
			try
			{
				// The byte TTL is widened to int. A TTL of 1, for example, keeps the datagrams on
				// the local subnet.
				FSocket_net.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastTimeToLive, (int)TTL);
				FSocket_net.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastLoopback, Loop);
				return (Int32)MCGenErrors.MCERR_OK;
			}
			catch (SocketException Ex)
			{
				return Ex.ErrorCode;
			}
		}

		// returns socket parameters that socket was bound to: IP EndPoint (ip+port)
		public IPEndPoint InAddr
		{ 
			get 
			{ 
				return FAddr;
			}
		}
	}
}
