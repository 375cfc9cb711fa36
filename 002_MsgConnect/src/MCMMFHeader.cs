/*
 * Defines a six-field header pinned to byte offsets 0 through 20, four bytes apart, so its
 * unmanaged layout is fixed regardless of field order.
 */
namespace MsgConnect
{
    using System.Runtime.InteropServices;
    
    [StructLayout(LayoutKind.Explicit)]
    public class MCMMFHeader
    {
        [FieldOffset(0)]
        public int dwMMFSize;
        [FieldOffset(4)]
        public int dwErrorCode;
        [FieldOffset(8)]
        public bool bIsFirst;
        [FieldOffset(12)]
        public int dwDataSize;
        [FieldOffset(16)]
        public int dwBlockStart;
        [FieldOffset(20)]
        public int dwBlockSize;
    }
}
