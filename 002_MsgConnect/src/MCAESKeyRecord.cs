/*
 * Pairs a Remote string with separate encryption and decryption key arrays.
 */
namespace MsgConnect
{
	public class MCAESKeyRecord
	{
		public MCAESKeyRecord()
		{
		}

		public string Remote;

		public uint[] EncKey;
		public uint[] DecKey;
	}
}
