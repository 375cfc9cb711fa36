/*
 * Holds one cipher context: a 54-word expanded key, a 16-byte vector, and a 16-byte tail buffer.
 */
namespace MsgConnect
{
	class AESContext192
	{
		// Expanded key
		public uint[] ExpandedKey;

		public byte[] Vector;
		// Remaining buffer from processing
		public byte[] Tail;
		/// <summary>
		/// Counts the valid bytes at the start of Tail, which is zero after construction.
		/// </summary>
		public uint TailLen;

		public AESContext192()
		{
			Tail			= new byte [16];
			Vector			= new byte [16];
			ExpandedKey		= new uint [54];
			TailLen			= 0;
		}

		public object Clone()
		{
			AESContext192 c = new AESContext192();

			c.ExpandedKey= (uint[])ExpandedKey.Clone();
			c.Vector= (byte[])Vector.Clone();
			c.Tail = (byte[])Tail.Clone();
			c.TailLen = TailLen;

			return c;
		}
	}
}
