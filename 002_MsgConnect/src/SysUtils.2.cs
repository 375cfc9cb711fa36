using System;
using System.Threading;
using System.Runtime.InteropServices;

namespace MsgConnect
{
	public class SysUtils
	{
		[DllImport("Kernel32.dll", EntryPoint = "GetLastError")]
		public static extern uint GetLastError();

		[DllImport("Kernel32.dll", EntryPoint = "CloseHandle")]
		public static extern bool CloseHandle(IntPtr hObject);

		[DllImport("Kernel32.dll", EntryPoint="Sleep")]
		public static extern bool Sleep(int dwMilliseconds);

		[DllImport("Kernel32.dll", EntryPoint="WaitForMultipleObjects")]
		public static extern int WaitForMultipleObjects(int nCount, IntPtr[] Handles, bool bWaitAll, uint Timeout);

		[DllImport("Kernel32.dll", EntryPoint="WaitForSingleObject")]
		public static extern int WaitForSingleObject(IntPtr Handle, uint Timeout);

		public const int STATUS_TIMEOUT = 0x00000102;

		public static bool WaitOneHandle(WaitHandle waitHandle, uint Timeout)
		{
			return WaitForSingleObject(waitHandle.Handle, Timeout) != STATUS_TIMEOUT;
		}

		public static int WaitAnyHandle(WaitHandle[] waitHandles)
		{
			System.IntPtr[] handles = new System.IntPtr[waitHandles.Length];
			for (uint x = 0; x < waitHandles.Length; x++)
				handles[x] = waitHandles[x].Handle;
			return WaitForMultipleObjects(waitHandles.Length, handles, false, uint.MaxValue);
		}

		public static int WaitAnyHandle(WaitHandle[] waitHandles, uint timeout)
		{
			System.IntPtr[] handles = new System.IntPtr[waitHandles.Length];
			for (uint x = 0; x < waitHandles.Length; x++)
				handles[x] = waitHandles[x].Handle;
			return WaitForMultipleObjects(waitHandles.Length, handles, false, timeout);
		}

		public static bool WaitAllHandles(WaitHandle[] waitHandles)
		{
			System.IntPtr[] handles = new System.IntPtr[waitHandles.Length];
			for (uint x = 0; x < waitHandles.Length; x++)
				handles[x] = waitHandles[x].Handle;
			return WaitForMultipleObjects(waitHandles.Length, handles, true, uint.MaxValue) != STATUS_TIMEOUT;
		}

		public static bool WaitAllHandles(WaitHandle[] waitHandles, uint timeout)
		{
			System.IntPtr[] handles = new System.IntPtr[waitHandles.Length];
			for (uint x = 0; x < waitHandles.Length; x++)
				handles[x] = waitHandles[x].Handle;
			return WaitForMultipleObjects(waitHandles.Length, handles, true, timeout) != STATUS_TIMEOUT;
		}
	}
}
