namespace MsgConnect
{
	using System;
	using System.Runtime.InteropServices;

	public class MapFileWrapper
	{
		public const uint FILE_MAP_ALL_ACCESS = 0xf001f;
		public const uint ERROR_ALREADY_EXISTS = 183;

		[DllImport("Kernel32.dll", SetLastError=true)]
		public static extern IntPtr OpenFileMapping(uint dwDesiredAccess, bool bInheritHandle, string lpName);

		[DllImport("Kernel32.dll", SetLastError=true)]
		public static extern IntPtr CreateFileMapping(IntPtr hFile, [In, Out, MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "MsgConnect.SecurityAttributesMarshaler")] SecurityAttributes lpAttributes, uint flProtect, 
			uint dwMaximumSizeHigh, uint dwMaximumSizeLow, string lpName);

		[DllImport("Kernel32.dll", SetLastError=true)]
		public static extern IntPtr MapViewOfFile(IntPtr hFileMappingObject, uint dwDesiredAccess, uint dwFileOffsetHigh, uint dwFileOffsetLow,
			uint dwNumberOfBytesToMap);

		[DllImport("Kernel32.dll", SetLastError=true)]
		public static extern bool UnmapViewOfFile(IntPtr lpBaseAddress);
        
		public static void WriteArray(IntPtr StartAddress, byte[] Source)
		{
			WriteArray(StartAddress, 0, Source);
		}

		public static void WriteArray(IntPtr StartAddress, int Offset, byte[] Source)
		{
			for (int I = 0; I < Source.Length; I++)
			{
				Marshal.WriteByte(StartAddress, I + Offset, Source[I]);
			}
		}

		public static void ReadArray(IntPtr StartAddress, int Offset, byte[] Destination)
		{
			for (int I = 0; I < Destination.Length; I++)
			{
				Destination[I] = Marshal.ReadByte(StartAddress, Offset + I);
			}
		}

		public static void ReadArray(IntPtr StartAddress, byte[] Destination)
		{
			ReadArray(StartAddress, 0, Destination);
		}
	}
}
