/*
 * A MemoryStream that grows its capacity by about a third when a write would overflow it, and can
 * be loaded with a block and rewound for reading.
 */
using System;
using System.IO;

namespace MsgConnect
{
    // ***********************************************************
    // TDirectMemoryStream class 
    // *************************************************** ********
    public class TDirectMemoryStream : MemoryStream
	{
		public void SetPointer(byte[] Array, int Size)
		{
			Write(Array, 0, Size);
			Position = 0;
			Capacity = Size;
		}
		protected object Realloc(ref int NewCapacity)
		{
			if (NewCapacity < 0 || Capacity > NewCapacity) return null;
			Capacity = NewCapacity;
			return null;
		}
		public override void Write(byte[] buffer, int offset, int count)
		{
			if (Capacity < Position + count)
			{
				// With capacity 300 at position 290, a 20-byte write grows the capacity to 399.
				int newc = (int)(Capacity * 1.33 + 0.5);
				if (newc < Position + count) newc = (int)(Position + count);
				Realloc(ref newc);
			}
			base.Write(buffer,offset,count);
		}
	}
}
