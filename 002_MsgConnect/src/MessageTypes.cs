using System;

namespace MsgConnect
{
	public delegate void MCNotifyProc(Object UserData, ref MCMessage Message);
	public delegate void MCErrorProc(Object UserData, ref MCMessage Message, int ErrorCode);

	public interface MCBaseSealing: MCBaseTransformer 
	{
		void Seal(string Remote, Byte[] InData, int InDataSize, out Byte[] OutData, out int OutDataSize, out bool Success);
		void UnSeal(string Remote, Byte[] InData, int InDataSize, out Byte[] OutData, out int OutDataSize, int TransformID, out bool success);
	}

	public interface MCBaseEncryption: MCBaseTransformer 
	{
		void Encrypt(string Remote, Byte[] InData, int InDataSize, out Byte[] OutData, out int OutDataSize, out bool Success);
		void Decrypt(string Remote, Byte[] InData, int InDataSize, out Byte[] OutData, out int OutDataSize, int TransformID, out bool success);
	}

	public interface MCBaseCompression: MCBaseTransformer 
	{
		void Compress(string Remote, Byte[] InData, int InDataSize, out Byte[] OutData, out int OutDataSize, out bool Success);
		void Decompress(string Remote, Byte[] InData, int InDataSize, out Byte[] OutData, out int OutDataSize, int TransformID, out bool success);
	}

	public interface MCBaseTransformer
	{
		int GetID();
	}

	public struct MCInetHeader
	{
		public int dwSignature;		//4字节的保留字，调试和字段校验作用
		public int dwDataSize;		//4字节的数据长度字段
		public int dwCompressID;	//4字节的数据压缩方法字段
		public int dwEncryptID;		//4字节的数据加密方法字段
		public int dwSealID;		//4字节的数据校验方法字段
	}

	public struct MessageDigest128
	{
		public const Byte Size = 16;
		public UInt32 A;
		public UInt32 B;
		public UInt32 C;
		public UInt32 D;
	}

	public enum SizeOf
	{
		LongInt = 4,
		Header = 20,
	}

	public enum MCInetTransportMode
	{
		stmP2P,
		stmServer,
		stmClient
	};

	public enum MCSocketDir
	{
		isdOutgoing,
		isdIncoming
	};

	public enum MCSocketType
	{
		istStream,
		istDatagram
	};

	public enum MCSocketState
	{ 
		issNotASocket,
		issInitializing,
		issInitialized,
		issBound,
		issConnected,
		issListening
	};

	public enum MCSocksVersion 
	{ 
		mcSocksV4 = 4,
		mcSocksV5 = 5
	};

	public enum MCBinDataType
	{
		bdtConst,
		bdtVar
	}

	public enum MCSocksAuthentication
	{
		saNoAuthentication,
		saUsercode
	}

	public enum MCTransactCmd
	{
		itcNormal,
		itcTransactionPart,
		itcTransactionStart,
		itcTransactionCommit,
		itcTransactionRollback
	};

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
	};
}
