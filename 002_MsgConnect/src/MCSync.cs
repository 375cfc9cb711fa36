namespace MsgConnect
{
	using System;
	using System.ComponentModel;
	using System.Security.Principal;
	using System.Runtime.InteropServices;
	using System.Threading;

	public class Semaphore : WaitHandle
	{
		[DllImport("Kernel32.dll")]
		static extern IntPtr CreateSemaphore([In, Out, MarshalAs(UnmanagedType.CustomMarshaler, 
												 MarshalType = "MsgConnect.SecurityAttributesMarshaler")] SecurityAttributes lpSemaphoreAttributes, 
											 int lInitialCount, int lMaximumCount, string lpName);

		[DllImport("Kernel32.dll")]
		static extern bool ReleaseSemaphore(IntPtr Handle, int Increment, out int PrevCount);

		public Semaphore(SecurityAttributes SAttr, int initCount, int MaxCount, string Name)
		{
			Handle = Semaphore.CreateSemaphore(SAttr, initCount, MaxCount, Name);
		}

		public bool ReleaseSemaphore(int Increment, out int PrevCount)
		{
			return Semaphore.ReleaseSemaphore(Handle, Increment, out PrevCount);
		}

		public override void Close()
		{
			if (Handle != new IntPtr(-1))
			{
				SysUtils.CloseHandle(Handle);
				Handle = new IntPtr(-1);
			}
		}

		protected override void Dispose(bool disposing) 
		{
			Close();
		}
	}

	public class SysMutex : WaitHandle
	{
		public const uint MUTEX_ALL_ACCESS = 0x1f0001;
		
		[DllImport("Kernel32.dll")]
		static extern IntPtr CreateMutex([In, Out, MarshalAs(UnmanagedType.CustomMarshaler, 
											 MarshalType = "MsgConnect.SecurityAttributesMarshaler")] SecurityAttributes lpMutexAttributes, bool bInitialOwner,
			string lpName);
        
		[DllImport("Kernel32.dll")]
		[return: MarshalAs(UnmanagedType.Bool)]
		static extern bool ReleaseMutex(IntPtr Handle);

		public SysMutex(SecurityAttributes SAttr, bool InitialOwner, string MutexName, out bool IsNew)
		{
			Handle = SysMutex.CreateMutex(SAttr, InitialOwner, MutexName);
			if (Handle.ToInt64() == 0)
			{
				throw new Win32Exception((int) SysUtils.GetLastError());
			}
			IsNew = SysUtils.GetLastError() == SysUtils.ERROR_SUCCESS;
		}

		public bool Release()
		{
			return SysMutex.ReleaseMutex(Handle);
		}

		public override void Close()
		{
			if (Handle != new IntPtr(-1))
			{
				SysUtils.CloseHandle(Handle);
				Handle = new IntPtr(-1);
			}
		}

		protected override void Dispose(bool disposing) 
		{
			Close();
		}
	}

	public class SysEvent : WaitHandle
	{
		public const uint EVENT_ALL_ACCESS = 0x1F0003;
		
		[DllImport("Kernel32.dll")]
		static extern IntPtr CreateEvent([In, Out, MarshalAs(UnmanagedType.CustomMarshaler, 
											MarshalType = "MsgConnect.SecurityAttributesMarshaler")] SecurityAttributes lpEventAttributes, bool bManualReset, bool bInitialState, string lpName);

		[DllImport("Kernel32.dll")]
		static extern IntPtr OpenEvent(uint dwDesiredAccess, bool bInheritHandle, string lpName);
		
		[DllImport("Kernel32.dll")]
		[return: MarshalAs(UnmanagedType.Bool)]
		static extern bool SetEvent(IntPtr hEvent);

		[DllImport("Kernel32.dll")]
		[return: MarshalAs(UnmanagedType.Bool)]
		static extern bool ResetEvent(IntPtr hEvent);
		
		public SysEvent(SecurityAttributes SAttr, bool ManualReset, bool InitialState, string EventName)
		{
			Handle = SysEvent.CreateEvent(SAttr, ManualReset, InitialState, EventName);
		}

		private SysEvent(IntPtr Handle)
		{
			this.Handle = Handle;
		}

		public static SysEvent OpenSysEvent(uint DesiredAccess, bool InheritHandle, string EventName)
		{
			IntPtr Handle = SysEvent.OpenEvent(DesiredAccess, InheritHandle, EventName);
			return Handle != IntPtr.Zero && Handle != WaitHandle.InvalidHandle ? new SysEvent(Handle) : null; 
		}
		
		public bool Set()
		{
			return SysEvent.SetEvent(Handle);
		}
		
		public bool Reset()
		{
			return SysEvent.ResetEvent(Handle);
		}

		public override void Close()
		{
			if (Handle != new IntPtr(-1))
			{
				SysUtils.CloseHandle(Handle);
				Handle = new IntPtr(-1);
			}
		}

		protected override void Dispose(bool disposing) 
		{
			Close();
		}
	}
}
