/*
 * Holds one cipher context: a 44-word expanded key, a 16-byte vector, and a 16-byte tail buffer.
 */
namespace MsgConnect
{
	class AESContext128
	{
		// Expanded key
		public uint[] ExpandedKey;

		public byte[] Vector;
		// Remaining buffer from processing
		public byte[] Tail;
		public uint TailLen;

		public AESContext128()
		{
			Tail			= new byte [16];
			Vector			= new byte [16];
			ExpandedKey		= new uint [44];
			TailLen			= 0;
		}

		public object Clone()
		{
			AESContext128 c = new AESContext128();

			// Each array is cloned, so the copy and the original keep separate state.
			c.ExpandedKey= (uint[])ExpandedKey.Clone();
			c.Vector= (byte[])Vector.Clone();
			c.Tail = (byte[])Tail.Clone();
			c.TailLen = TailLen;

			return c;
		}
	}
}
