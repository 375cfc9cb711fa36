/*
 * Exposes Win32 file-mapping imports and helpers that build a security descriptor in unmanaged
 * memory and copy byte arrays to and from raw addresses one byte at a time. The descriptor pointer
 * travels as an IntPtr boxed in an object, which SetSecurityDescriptorDacl unboxes.
 */
namespace MsgConnect
{
	using System;
	using System.Runtime.InteropServices;

	public class MapFileWrapper
	{
		public const uint FILE_MAP_ALL_ACCESS = 0xf001f;
		public const uint ERROR_ALREADY_EXISTS = 183;
		public const uint PAGE_READWRITE = 0x04;
		/// <summary>
		/// Taken from SecurityDescriptorRevision, so it equals 1.
		/// </summary>
		public const uint SECURITY_DESCRIPTOR_REVISION = (uint) SecurityDescriptorRevision.SECURITY_DESCRIPTOR_REVISION;

		[DllImport("Kernel32.dll", SetLastError=true)]
		public static extern IntPtr OpenFileMapping(uint dwDesiredAccess, bool bInheritHandle, string lpName);

		/// <summary>
		/// This overload hands the attributes to a custom marshaler; the next one passes them by
		/// reference.
		/// </summary>
		[DllImport("Kernel32.dll", SetLastError=true)]
		public static extern IntPtr CreateFileMapping(IntPtr hFile, [In, Out, MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "MsgConnect.SecurityAttributesMarshaler")] SecurityAttributes lpAttributes, uint flProtect, 
			uint dwMaximumSizeHigh, uint dwMaximumSizeLow, string lpName);

		[DllImport("Kernel32.dll", SetLastError=true)]
		public static extern IntPtr CreateFileMapping(IntPtr hFile, ref SecurityAttributes lpAttributes, uint flProtect, 
			uint dwMaximumSizeHigh, uint dwMaximumSizeLow, string lpName);

		[DllImport("Kernel32.dll", SetLastError=true)]
		public static extern IntPtr MapViewOfFile(IntPtr hFileMappingObject, uint dwDesiredAccess, uint dwFileOffsetHigh, uint dwFileOffsetLow,
			uint dwNumberOfBytesToMap);

		[DllImport("Kernel32.dll", SetLastError=true)]
		public static extern bool UnmapViewOfFile(IntPtr lpBaseAddress);

		// The descriptor lives in unmanaged memory that is not freed, as it must outlast the
		//  security attributes that point to it
		public static bool InitializeSecurityDescriptor(out object pSecurityDescriptor, uint dwRevision)
		{
			IntPtr pSD = SysUtils.AllocGlobal(SECURITY_DESCRIPTOR.SizeOf);
			pSecurityDescriptor = pSD;
			return SysUtils.InitializeSecurityDescriptor(pSD, dwRevision);
		}

		public static bool SetSecurityDescriptorDacl(ref object pSecurityDescriptor, bool bDaclPresent, object pDacl, bool bDaclDefaulted)
		{
			// pSecurityDescriptor must hold a boxed IntPtr, as InitializeSecurityDescriptor
			// produces, or the cast throws. A null pDacl is passed as IntPtr.Zero, and the Win32
			// int result is converted back to bool.
			return SysUtils.ToBool(SysUtils.SetSecurityDescriptorDacl((IntPtr) pSecurityDescriptor, SysUtils.FromBool(bDaclPresent),
				pDacl == null ? IntPtr.Zero : (IntPtr) pDacl, SysUtils.FromBool(bDaclDefaulted)));
		}
        
		public static void WriteArray(IntPtr StartAddress, byte[] Source)
		{
			WriteArray(StartAddress, 0, Source);
		}

		/// <summary>
		/// Writes Source.Length bytes starting at StartAddress + Offset; the caller must ensure
		/// that region is mapped and large enough.
		/// </summary>
		public static void WriteArray(IntPtr StartAddress, int Offset, byte[] Source)
		{
			for (int I = 0; I < Source.Length; I++)
			{
				Marshal.WriteByte(StartAddress, I + Offset, Source[I]);
			}
		}

		/// <summary>
		/// Fills all of Destination, so its length sets how many bytes are read from StartAddress +
		/// Offset.
		/// </summary>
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
