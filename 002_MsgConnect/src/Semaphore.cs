/*
 * Wraps a Win32 semaphore created through Kernel32 as a WaitHandle, so it can be waited on like
 * other .NET handles and released by a chosen count.
 */
using System;
using System.Threading;
using System.Runtime.InteropServices;

namespace MsgConnect
{
	public class Semaphore : WaitHandle
	{
		[DllImport("Kernel32.dll", EntryPoint = "CreateSemaphore")]
		private static extern IntPtr CreateSemaphore(ref SecurityAttributes lpSemaphoreAttributes, int lInitialCount, int lMaximumCount, string lpName);

		[DllImport("Kernel32.dll", EntryPoint = "ReleaseSemaphore")]
		private static extern bool ReleaseSemaphore(IntPtr Handle, int Increment, out int PrevCount);


		public Semaphore(ref SecurityAttributes SAttr, int initCount, int MaxCount, string Name) 
		{
			Handle = CreateSemaphore(ref SAttr, initCount, MaxCount, Name);
		}

		/// <summary>
		/// Adds Increment to the count; PrevCount receives the count before the call, and false
		/// comes back if the maximum would be exceeded.
		/// </summary>
		public bool ReleaseSemaphore(int Increment, out int PrevCount)
		{
			return ReleaseSemaphore(Handle, Increment, out PrevCount);
		}

		public override void Close()
		{
			SysUtils.CloseHandle(Handle);
			Handle = InvalidHandle;	// closed here: the base must not close it again
			base.Close();
		}
	}
}
