/*
 * Wraps a Win32 event as a WaitHandle, either created anew or opened by name through Kernel32,
 * with Set and Reset mapped straight onto the native calls.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace MsgConnect
{
	public class SysEvent : WaitHandle
	{
		[DllImport("Kernel32.dll", EntryPoint = "CreateEvent")]
		private static extern IntPtr CreateEvent(ref SecurityAttributes lpEventAttributes, bool bManualReset, bool bInitialState, string lpName);

		[DllImport("Kernel32.dll", EntryPoint = "OpenEvent")]
		private static extern IntPtr OpenEvent(uint dwDesiredAccess, bool bInheritHandle, string lpName);

		[DllImport("Kernel32.dll", EntryPoint = "SetEvent")]
		private static extern bool SetEvent(IntPtr hEvent);

		[DllImport("Kernel32.dll", EntryPoint = "ResetEvent")]
		private static extern bool ResetEvent(IntPtr hEvent);


		/// <summary>
		/// Access mask callers pass to OpenSysEvent to request full rights on an existing event.
		/// </summary>
		public const uint EVENT_ALL_ACCESS = 0x1F0003;

		public SysEvent(ref SecurityAttributes SAttr, bool ManualReset, bool InitialState, string EventName)
		{
			Handle = CreateEvent(ref SAttr, ManualReset, InitialState, EventName);
		}

		private SysEvent(IntPtr Handle) : base()
		{
			this.Handle = Handle;
		}

		public static SysEvent OpenSysEvent(uint DesiredAccess, bool InheritHandle, string EventName)
		{
			IntPtr hEvent = OpenEvent(DesiredAccess, InheritHandle, EventName);
			// OpenEvent reports failure, such as no event with that name, by a zero handle, so the
			// caller gets null instead of a wrapper around an unusable handle.
			if (hEvent != IntPtr.Zero && hEvent != InvalidHandle)
				return new SysEvent(hEvent);
			else
				return null;
		}

		public bool Set()
		{
			return SetEvent(Handle);
		}

		public bool Reset()
		{
			return ResetEvent(Handle);
		}

		public override void Close()
		{
			base.Close ();
		}
	}
}
