using System;
using System.Security.Cryptography;

namespace MsgConnect
{
	public class MCMD5Sealing
	{
		/// <summary>
		/// MD5 of the first Size bytes of Data; A..D are the digest's four little-endian words.
		/// </summary>
		public static MessageDigest128 HashMD5(byte[] Data, int Size)
		{
			MessageDigest128 Result = new MessageDigest128();
			byte[] Digest;
			using (MD5 md5 = MD5.Create())
			{
				Digest = md5.ComputeHash(Data, 0, Size);
			}
			Result.A = Utils.BytesToUInt32(Digest, 0);
			Result.B = Utils.BytesToUInt32(Digest, 4);
			Result.C = Utils.BytesToUInt32(Digest, 8);
			Result.D = Utils.BytesToUInt32(Digest, 12);
			return Result;
		}
	}
}
