/*
 * Holds process-wide static OS flags and shared constants, plus small helpers for the current
 * thread and byte buffers.
 */
using System.Threading;

namespace MsgConnect
{
	public class OSRunning
	{
		/// <summary>
		/// Every flag starts false except IsWinNTUp, and all are public static fields, so any code
		/// may reassign them.
		/// </summary>
		public static bool IsLinux = false;
		public static bool IsWin95 = false;
		public static bool IsWinNT = false;
		public static bool IsWin2000 = false;
		public static bool IsWinNTUp = true;
		public static bool IsWin2000Up = false;
		public static bool IsWinXP = false;
		public static bool IsWinXPUp = false;
		public static bool IsWin95OSR2 = false;
		public static bool IsWin98 = false;
		public static bool IsWinME = false;
		public static bool IsWin98Up = false;
	}
	public class MCBaseConst
	{
		public const byte WAIT_OBJECT_0 = 0;
		public const uint WAIT_TIMEOUT = 0x102;
		public const uint WAIT_FAILED = 0xffffffff;
		public const int MSEC_TO_TICKS = 10000;		// DateTime ticks are 100 ns
		public const byte mdtEmpty = (byte) MCBinDataType.bdtConst;	// reply carries no data back
		public static Thread IntGetCurrentThreadID()
		{
			Thread Result;
			Result = Thread.CurrentThread;
			return Result;
		}
		public static byte[] MCMemAlloc(int Size)
		{
			byte[] Result;
			// Sizes of zero or less give null, not an empty array: MCMemAlloc(0) returns null,
			// while MCMemAlloc(16) returns a zeroed 16-byte array.
			if (Size > 0) Result = new byte[unchecked((uint) Size)]; else Result = null;
			return Result;
		}
		public static void MCMemFree(ref byte[] Block)
		{
			// Only the caller's reference is cleared, through the ref parameter.
			Block = null;
		}
		public static void SendDebugString(string ThreadName, string Report)
		{
		}
		public static void SendDebugString(string Report)
		{
			string T = System.Threading.Thread.CurrentThread.Name;
		}
		public static string GetCurrentThreadID()
		{
			string Result;
			// Gives the thread's Name, which is null for an unnamed thread.
			Result = System.Threading.Thread.CurrentThread.Name;
			return Result;
		}
	}
}
