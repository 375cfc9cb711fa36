/*
 * Declares sequential-layout mirrors of the Win32 SECURITY_ATTRIBUTES and SECURITY_DESCRIPTOR
 * records for marshalling to native calls.
 */
using System;
using System.Runtime.InteropServices;

namespace MsgConnect
{
    // cross-platform types

    // SECURITY_DESCRIPTOR_CONTROL, a WORD
    [Flags]
    public enum SecurityDescriptorControlFlags : ushort
    {
    }

    // passed by ref to CreateSemaphore/CreateEvent/CreateFileMapping; null gives default security
    [StructLayout(LayoutKind.Sequential)]
    public class SecurityAttributes
    {
        /// <summary>
        /// Win32 requires this to hold the structure's size in bytes.
        /// </summary>
        public int nLength;
        public IntPtr lpSecurityDescriptor;
        public bool bInheritHandle;
    }

    public struct SECURITY_DESCRIPTOR
    {
        private byte Revision;
        private byte Sbz1;
        private SecurityDescriptorControlFlags Control;
        private System.IntPtr Owner;
        private System.IntPtr Group;
        private System.IntPtr Sacl;
        private System.IntPtr Dacl;
        /// <summary>
        /// Static fields are not marshalled, so SizeOf measures only the seven instance fields; the
        /// result depends on pointer size.
        /// </summary>
        public static readonly int SizeOf = Marshal.SizeOf(typeof(SECURITY_DESCRIPTOR));
    }
    public struct SECURITY_ATTRIBUTES
    {
        public uint nLength;
        public IntPtr lpSecurityDescriptor;
        /// <summary>
        /// Win32 BOOL: a nonzero value makes the handle inheritable.
        /// </summary>
        public int bInheritHandle;
        public static readonly int SizeOf = Marshal.SizeOf(typeof(SECURITY_ATTRIBUTES));
    }
}
