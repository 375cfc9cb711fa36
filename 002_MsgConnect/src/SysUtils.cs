/*
 * Gathers Win32 imports and small static helpers for interop: error codes, BOOL-to-bool
 * conversion, unmanaged allocation through Marshal, and waits on the native handles of
 * AutoResetEvent objects. The wait helpers collect each event's Handle into an array and call
 * WaitForSingleObject or WaitForMultipleObjects. They wait either forever or with a timeout in
 * milliseconds.
 */
namespace MsgConnect
{
	using System;
	using System.Runtime.InteropServices;
	using System.Threading;
	
	public class SysUtils
	{
		/// <summary>
		/// Pulse is 1, so Reset is 2 and Set is 3.
		/// </summary>
		private enum EventFlags 
		{
			Pulse = 1,
			Reset,
			Set
		}

		public const int FALSE = 0;
		public const int TRUE = 1;
		public const int SUCCESS = 0;

		public const int ERROR_SUCCESS = 0;
		public const int ERROR_ACCESS_DENIED = 5;
		public const int ERROR_BAD_LENGTH = 24;
		public const int ERROR_INSUFFICIENT_BUFFER = 122;
		public const int ERROR_NO_TOKEN = 1008;
		public const int ERROR_NOT_ALL_ASSIGNED = 1300;
		public const int ERROR_NONE_MAPPED = 1332;
		/// <summary>
		/// 0x102 is 258, the value the Win32 wait functions return on timeout.
		/// </summary>
		public const int STATUS_TIMEOUT = 0x102;

		[DllImport("Kernel32.dll")]
		public static extern uint GetLastError();

		[DllImport("Kernel32.dll")]
		public static extern void SetLastError(uint dwErrCode);

		[DllImport("Kernel32.dll")]
		public static extern bool CloseHandle(IntPtr hObject);

		[DllImport("Kernel32.dll")]
		public static extern bool Sleep(int dwMilliseconds);

		[DllImport("Kernel32.dll")]
		public static extern int WaitForMultipleObjects(uint nCount, IntPtr[] Handles, bool bWaitAll, uint Timeout);

		[DllImport("Kernel32.dll")]
		public static extern int WaitForSingleObject(IntPtr Handle, uint Timeout);

		[DllImport("advapi32", CharSet=CharSet.Auto, SetLastError=true)]
		public static extern bool InitializeSecurityDescriptor(IntPtr pSecurityDescriptor, uint dwRevision);

		[DllImport("advapi32", CharSet=CharSet.Auto, SetLastError=true)]
		public static extern int SetSecurityDescriptorDacl(IntPtr pSecurityDescriptor, int bDaclPresent, IntPtr pDacl, int bDaclDefaulted);

		[DllImport("advapi32", SetLastError=true)]
		public static extern bool IsValidSecurityDescriptor(IntPtr pSecurityDescriptor);
		
		public static bool ToBool(int bValue)
		{
			// Any nonzero int counts as true, as with Win32 BOOL.
			return  bValue != SysUtils.FALSE;
		}

		public static int FromBool(bool bValue)
		{
			return bValue == true ? SysUtils.TRUE : SysUtils.FALSE;
		}

		public static IntPtr AllocGlobal(uint cbSize)
		{
			return AllocGlobal((int) cbSize);
		}
		
		public static IntPtr AllocGlobal(int cbSize)
		{
			return Marshal.AllocHGlobal(cbSize);
		}


		public static void FreeGlobal(IntPtr ptr)
		{
			// A zero pointer is skipped rather than passed to FreeHGlobal.
			if (ptr != IntPtr.Zero)
			{
				Marshal.FreeHGlobal(ptr);
			}
		}

		[CLSCompliant(false)]
		public static bool WaitOneHandle(AutoResetEvent waitHandle, uint Timeout) 
		{
			// Any result other than a timeout reads as true, including a failure code.
			return  SysUtils.WaitForSingleObject(waitHandle.Handle, Timeout) != SysUtils.STATUS_TIMEOUT;
		}

		[CLSCompliant(false)]
		public static int WaitAnyHandle(AutoResetEvent[] waitHandles) 
		{
			// Win32 multi-object waits accept at most 64 handles, which bounds waitHandles.Length.
			IntPtr[] HandleList = new IntPtr[waitHandles.Length];
			for(int I=0; I < waitHandles.Length; I++)
			{
				HandleList[I] = waitHandles[I].Handle;
			}
			// Returns the raw wait result, which for a signalled handle is its index; for example,
			// 1 for the second event. uint.MaxValue is the infinite timeout.
			return SysUtils.WaitForMultipleObjects((uint) waitHandles.Length, HandleList, false, uint.MaxValue);
		}

		[CLSCompliant(false)]
		public static int WaitAnyHandle(AutoResetEvent[] waitHandles, uint timeout) 
		{
			IntPtr[] HandleList = new IntPtr[waitHandles.Length];
			for(int i=0; i < waitHandles.Length; i++)
				HandleList[i] = waitHandles[i].Handle;
			return SysUtils.WaitForMultipleObjects((uint) waitHandles.Length, HandleList, false, timeout);
		}

		/// <summary>
		/// With bWaitAll true and no timeout, the call returns only once every event is signalled
		/// or the wait fails.
		/// </summary>
		public static bool WaitAllHandles(AutoResetEvent[] waitHandles) 
		{
			IntPtr[] HandleList = new IntPtr[waitHandles.Length];
			for (int I=0; I < waitHandles.Length; I++)
			{
				HandleList[I] = waitHandles[I].Handle;
			}
			return SysUtils.WaitForMultipleObjects((uint) waitHandles.Length, HandleList, true, uint.MaxValue) != SysUtils.STATUS_TIMEOUT;
		}

		/// <summary>
		/// Same as above, but a timeout gives false.
		/// </summary>
		public static bool WaitAllHandles(AutoResetEvent[] waitHandles, uint timeout)
		{
			IntPtr[] HandleList = new IntPtr[waitHandles.Length];
			for (int I = 0; I < waitHandles.Length; I++)
			{
				HandleList[I] = waitHandles[I].Handle;
			}
			return SysUtils.WaitForMultipleObjects((uint) waitHandles.Length, HandleList, true, timeout) != SysUtils.STATUS_TIMEOUT;
		}
	}
}
