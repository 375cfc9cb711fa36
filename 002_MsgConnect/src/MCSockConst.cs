using System;

namespace MsgConnect
{
	/// <summary>
	/// Defines the basic constants utilized by Berkeley sockets.
	///</summary>
	public class MCSockConst
	{
		public const int SOMAXCONN = 5;
		public const int WSAHOST_NOT_FOUND = 11001;
		public const System.Byte SD_RECEIVE = 0;
		public const System.Byte SD_SEND = 1;
		public const System.Byte SD_BOTH = 2;

		public static System.IntPtr INVALID_SOCKET = ((System.IntPtr)(-1));
		public static int[] SocketTypes = new int[]{1, 2};		// Stream (TCP), Datagram (UDP) respectively
		public static bool WinsockInitialized;

		/// <summary>
		/// Throws an exception, if during any Win# socket method call the error value
		///is not zero.
		/// </summary>
		/// <param name="ErrorCode"></param>
		public static void WinsockErrorCheck(int ErrorCode)
		{
			if (ErrorCode != 0) throw new MCError(ErrorCode);
		}
	}
}
