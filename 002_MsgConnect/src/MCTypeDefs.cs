/*
 * Collects the shared enums, delegates, transformer interfaces and small structs used across the
 * library. These cover message, socket and transport states, proxy and tunnel settings, and the
 * compression, encryption and sealing contracts, each of which reports an integer ID.
 */
namespace MsgConnect
{
	using System.Runtime.CompilerServices;
	
	public enum MCBandwidthPolicy
	{
		bpFlexible,
		bpStrict
	}

	/// <summary>
	/// Each transform returns data, length and a success flag through out parameters; the reverse
	/// call also takes a TransformID.
	/// </summary>
	public interface MCBaseCompression : MCBaseTransformer 
	{
		void Compress(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, out bool Success);
		void Decompress(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, int TransformID, out bool success);
	}

	public interface MCBaseEncryption : MCBaseTransformer 
	{
		void Encrypt(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, out bool Success);
		void Decrypt(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, int TransformID, out bool success);
	}

	public interface MCBaseSealing : MCBaseTransformer
	{
		void Seal(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, out bool Success);
		void UnSeal(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, int TransformID, out bool success);
	}

	/// <summary>
	/// Identifies an implementation by number; MCZLibCompression returns 1.
	/// </summary>
	public interface MCBaseTransformer
	{
		int GetID(); 
	}

	public enum MCBinDataType
	{
		bdtConst,
		bdtVar,
		bdtFixed
	}

	public enum MCBuiltInSet
	{
		seAES = 1
	}

	public delegate void MCErrorProc(object UserData, ref MCMessage Message, int ErrorCode);

	public delegate void MCHandleMessageEvent(object Sender, MCHandleMessageEventArgs Args);

	/// <summary>
	/// Five 4-byte fields, 20 bytes in all, matching SizeOf.Header.
	/// </summary>
	public struct MCInetHeader
	{
		public int dwSignature;
		public int dwDataSize;
		public int dwCompressID;
		public int dwEncryptID;
		public int dwSealID;
	}

	public enum MCInetTransportMode
	{
		stmP2P,
		stmServer,
		stmClient
	}

	/// <summary>
	/// imsNone is the last member, so its implicit value is 9.
	/// </summary>
	public enum MCMessageState
	{
		imsQueued,
		imsDispatching,
		imsWaiting,
		imsProcessing,
		imsComplete,
		imsFailed,
		imsEmptyRequest,
		imsEmptyReply,
		imsExpired,
		imsNone
	}

	public delegate void MCNotifyProc(object UserData, ref MCMessage Message);

	public delegate void MCSocketConnectedEvent(object Sender, MCSocketConnectedEventArgs Args);

	public delegate void MCSocketCreationEvent(object Sender, MCSocketCreationEventArgs Args);

	public enum MCSocketDir 
	{
		isdOutgoing,
		isdIncoming
	}

	public delegate void MCSocketDisconnectedEvent(object Sender, MCSocketDisconnectedEventArgs Args);

	public enum MCSocketSide
	{
		issClient,	
		issServer
	}

	public enum MCSocketState
	{
		issNotASocket,		//not usable socket (no socket handle or socket is closed)
		issInitializing,	//socket is waiting for initialisation  
		issInitialized,		//socket was initialized - now it is possible to call bind or connect
		issBound,			//socket was bound - now it is possible to call listen on server side, or use it as UDP socket
		issConnected,		//socket has connection 
		issListening,		//socket is listenning for incoming connections (server side)
		issConnecting 		//socket is waiting for connection
	}

	public enum MCSocketType
	{
		istStream,
		istDatagram
	}

	public enum MCSocksAuthentication
	{
		saNoAuthentication,
		saUsercode  
	}

	public enum MCSocksVersion
	{
		/// <summary>
		/// The values equal the protocol version numbers, so a cast gives 4 or 5 directly.
		/// </summary>
		mcSocksV4 = 4,
		mcSocksV5 = 5
	}

	/// <summary>
	/// Implicit values run from 0 for itcNormal to 4 for itcTransactionRollback.
	/// </summary>
	public enum MCTransactCmd
	{
		itcNormal,
		itcTransactionPart,
		itcTransactionStart,
		itcTransactionCommit,
		itcTransactionRollback
	}

	public delegate void MCTranslateAddressEvent(object Sender, MCTranslateAddressEventArgs Args);

	public delegate void MCValidateCredentialsEvent(object Sender, MCValidateCredentialsEventArgs Arg);
	
	public enum MCWebTunnelAuthentication
	{
		wtaNoAuthentication,
		wtaRequiresAuthentication
	}

	/// <summary>
	/// Its value 1 is read as a uint by MapFileWrapper.
	/// </summary>
	public enum SecurityDescriptorRevision : int
	{
		SECURITY_DESCRIPTOR_REVISION = 1
	}

	public enum SizeOf
	{
		/// <summary>
		/// 5 * 4 = 20 bytes, the size of the five int fields of MCInetHeader.
		/// </summary>
		Header = 5*sizeof(int),
		LongInt = sizeof(int)
	}
	
	/// <summary>
	/// A 128-bit digest held as four 32-bit words, hence Size 16 = 4 * 4 bytes.
	/// </summary>
	public struct MessageDigest128
	{
		public const byte Size = 16;
		public uint A;
		public uint B;
		public uint C;
		public uint D;
	}
}
