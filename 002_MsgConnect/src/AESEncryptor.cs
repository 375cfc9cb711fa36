/*
 * Implements the AES block cipher with plain byte arithmetic over a column-major 16-byte state.
 * The static constructor builds the S-box and its inverse from GF(2^8) multiplication, and
 * ExpandKey derives the round-key words. EncryptBlock and DecryptBlock then run the rounds. A
 * caller expands a key with the matching ExpandKeyForEncryption method before any Encrypt call.
 * Before Decrypt, that same array must be converted in place with ExpandKeyForDecryption, because
 * decryption reads round keys already passed through InvMixColumn. The public methods differ only
 * in key length and round count: 10, 12 or 14.
 */
using System;

namespace MsgConnect
{
	/// <summary>
	/// AES (FIPS-197) on single 16-byte blocks for MCAESEncryption. Expanded keys hold
	/// 44, 54 and 64 words, the sizes of AESContext128/192/256; the key schedule fills
	/// them in whole key-length steps, so the 192 and 256 bit schedules carry a few words
	/// past the last round key. Each word keeps four key bytes, first byte lowest.
	/// A decryption key is the encryption key with InvMixColumns applied to the inner
	/// round keys (the equivalent inverse cipher).
	/// </summary>
	class AESEncryptor
	{
		/// <summary>
		/// Block size in bytes. EncryptBlock and DecryptBlock copy exactly this many bytes from
		/// InBuf, so Array.Copy throws on a shorter input.
		/// </summary>
		public const int cbBlock = 16;

		/// <summary>
		/// Filled once by the static constructor before first use; InvSBox ends up as the inverse
		/// permutation of SBox.
		/// </summary>
		private static byte[] SBox = new byte[256];
		private static byte[] InvSBox = new byte[256];

		static AESEncryptor()
		{
			// S-box: multiplicative inverse in GF(2^8), then the affine transform
			for (int x = 0; x < 256; x++)
			{
				// Zero has no inverse and stays zero. For any other x the search ends with a hit,
				// since every non-zero element of GF(2^8) has an inverse.
				byte inv = 0;
				if (x != 0)
				{
					for (int y = 1; y < 256; y++)
					{
						if (Mul((byte)x, (byte)y) == 1)
						{
							inv = (byte)y;
							break;
						}
					}
				}
				int s = inv;
				// XORs the inverse with its left rotations by 1 to 4 bits, each cut to 8 bits,
				// then XORs 0x63. For x = 0 this gives SBox[0] = 0x63.
				for (int i = 1; i <= 4; i++)
					s ^= ((inv << i) | (inv >> (8 - i))) & 0xff;
				s ^= 0x63;
				SBox[x] = (byte)s;
				// SBox is a permutation, so each s is reached exactly once and every InvSBox entry
				// gets written.
				InvSBox[s] = (byte)x;
			}
		}

		/// <summary>
		/// Multiplies by x in GF(2^8): it shifts left and XORs 0x1b when the top bit falls out. For
		/// example, 0x80 gives 0x100 ^ 0x1b, which cut to a byte is 0x1b.
		/// </summary>
		private static byte XTime(byte a)
		{
			return (byte)((a << 1) ^ (((a & 0x80) != 0) ? 0x1b : 0));
		}

		/// <summary>
		/// Shift-and-add product: for each set bit of b it XORs in the current multiple of a, then
		/// doubles a with XTime. For example, Mul(2, 3) = 2 ^ 4 = 6.
		/// </summary>
		private static byte Mul(byte a, byte b)
		{
			byte r = 0;
			while (b != 0)
			{
				if ((b & 1) != 0) r ^= a;
				a = XTime(a);
				b >>= 1;
			}
			return r;
		}

		private static uint SubWord(uint w)
		{
			return (uint)(SBox[w & 0xff] | (SBox[(w >> 8) & 0xff] << 8) | (SBox[(w >> 16) & 0xff] << 16) | (SBox[(w >> 24) & 0xff] << 24));
		}

		/// <summary>
		/// Key must hold at least Nk * 4 bytes, and W.Length decides how many words are produced.
		/// The first Nk words are the key itself.
		/// </summary>
		private static void ExpandKey(byte[] Key, int Nk, uint[] W)
		{
			byte Rcon = 1;
			for (int i = 0; i < Nk; i++)
				W[i] = Utils.BytesToUInt32(Key, i * 4);
			for (int i = Nk; i < W.Length; i++)
			{
				uint temp = W[i - 1];
				if (i % Nk == 0)
				{
					// With the first byte lowest, the rotation moves byte 0 to the top, which is
					// RotWord. Rcon goes onto the first byte and doubles at each use, so the ten
					// AES-128 steps use 0x01 through 0x80, then 0x1b and 0x36.
					temp = SubWord((temp >> 8) | (temp << 24)) ^ Rcon;
					Rcon = XTime(Rcon);
				}
				else if (Nk > 6 && i % Nk == 4)
					temp = SubWord(temp);
				W[i] = W[i - Nk] ^ temp;
			}
		}

		/// <summary>
		/// Round key n is words 4n to 4n+3. Word c goes into column c and its byte r into row r,
		/// matching the state index c * 4 + r.
		/// </summary>
		private static void AddRoundKey(byte[] State, uint[] W, int Round)
		{
			for (int c = 0; c < 4; c++)
			{
				uint w = W[Round * 4 + c];
				for (int r = 0; r < 4; r++)
					State[c * 4 + r] ^= (byte)(w >> (8 * r));
			}
		}

		private static void MixColumn(byte[] S, int o)
		{
			byte a0 = S[o], a1 = S[o + 1], a2 = S[o + 2], a3 = S[o + 3];
			// XTime(a) ^ a is 3a, so each output byte is one row of the circulant matrix 2, 3, 1,
			// 1 applied to the column.
			S[o]     = (byte)(XTime(a0) ^ XTime(a1) ^ a1 ^ a2 ^ a3);
			S[o + 1] = (byte)(a0 ^ XTime(a1) ^ XTime(a2) ^ a2 ^ a3);
			S[o + 2] = (byte)(a0 ^ a1 ^ XTime(a2) ^ XTime(a3) ^ a3);
			S[o + 3] = (byte)(XTime(a0) ^ a0 ^ a1 ^ a2 ^ XTime(a3));
		}

		private static void InvMixColumn(byte[] S, int o)
		{
			byte a0 = S[o], a1 = S[o + 1], a2 = S[o + 2], a3 = S[o + 3];
			// The inverse coefficients 14, 11, 13 and 9 need the general Mul rather than XTime.
			S[o]     = (byte)(Mul(a0, 14) ^ Mul(a1, 11) ^ Mul(a2, 13) ^ Mul(a3, 9));
			S[o + 1] = (byte)(Mul(a0, 9) ^ Mul(a1, 14) ^ Mul(a2, 11) ^ Mul(a3, 13));
			S[o + 2] = (byte)(Mul(a0, 13) ^ Mul(a1, 9) ^ Mul(a2, 14) ^ Mul(a3, 11));
			S[o + 3] = (byte)(Mul(a0, 11) ^ Mul(a1, 13) ^ Mul(a2, 9) ^ Mul(a3, 14));
		}

		private static void EncryptBlock(byte[] InBuf, uint[] W, int Nr, out byte[] OutBuf)
		{
			// Works on a copy, so InBuf is never changed and OutBuf is always a fresh array.
			byte[] S = new byte[cbBlock];
			Array.Copy(InBuf, 0, S, 0, cbBlock);
			AddRoundKey(S, W, 0);
			for (int round = 1; round <= Nr; round++)
			{
				// ShiftRows reads bytes from other columns, so results go to a new array; writing
				// into S would overwrite bytes not yet read. For example, row 1 of column 0 comes
				// from column 1.
				byte[] T = new byte[cbBlock];
				// SubBytes and ShiftRows: row r moves r columns left
				for (int c = 0; c < 4; c++)
					for (int r = 0; r < 4; r++)
						T[c * 4 + r] = SBox[S[((c + r) % 4) * 4 + r]];
				S = T;
				// The last round skips MixColumns.
				if (round != Nr)
					for (int c = 0; c < 4; c++)
						MixColumn(S, c * 4);
				AddRoundKey(S, W, round);
			}
			OutBuf = S;
		}

		private static void DecryptBlock(byte[] InBuf, uint[] W, int Nr, out byte[] OutBuf)
		{
			byte[] S = new byte[cbBlock];
			Array.Copy(InBuf, 0, S, 0, cbBlock);
			// Runs from round key Nr down to 0. Because the decryption key's inner round keys
			// already went through InvMixColumn, InvMixColumn can come before AddRoundKey in each
			// middle round.
			AddRoundKey(S, W, Nr);
			for (int round = Nr - 1; round >= 0; round--)
			{
				byte[] T = new byte[cbBlock];
				// InvSubBytes and InvShiftRows: row r moves r columns right
				for (int c = 0; c < 4; c++)
					for (int r = 0; r < 4; r++)
						T[((c + r) % 4) * 4 + r] = InvSBox[S[c * 4 + r]];
				S = T;
				// Round 0 is the final step and takes no InvMixColumns.
				if (round != 0)
					for (int c = 0; c < 4; c++)
						InvMixColumn(S, c * 4);
				AddRoundKey(S, W, round);
			}
			OutBuf = S;
		}

		/// <summary>
		/// Rewrites words 4 through Nr * 4 - 1 in place, which are rounds 1 to Nr - 1. Round 0,
		/// round Nr and any words past them are left unchanged. After this call the array suits
		/// only the Decrypt methods.
		/// </summary>
		private static void InvMixRoundKeys(uint[] W, int Nr)
		{
			byte[] S = new byte[4];
			for (int i = 4; i < Nr * 4; i++)
			{
				Utils.UInt32ToBytes(W[i], S, 0);
				InvMixColumn(S, 0);
				W[i] = Utils.BytesToUInt32(S, 0);
			}
		}

		public static void ExpandKeyForEncryption128(byte[] Key, out uint[] ExpandedKey)
		{
			ExpandedKey = new uint[44];
			ExpandKey(Key, 4, ExpandedKey);
		}

		public static void ExpandKeyForEncryption192(byte[] Key, out uint[] ExpandedKey)
		{
			ExpandedKey = new uint[54];
			ExpandKey(Key, 6, ExpandedKey);
		}

		public static void ExpandKeyForEncryption256(byte[] Key, out uint[] ExpandedKey)
		{
			ExpandedKey = new uint[64];
			ExpandKey(Key, 8, ExpandedKey);
		}

		/// <summary>
		/// Must follow ExpandKeyForEncryption128 on the same array, and only once; a second call
		/// would apply InvMixColumn again.
		/// </summary>
		public static void ExpandKeyForDecryption128(ref uint[] ExpandedKey)
		{
			InvMixRoundKeys(ExpandedKey, 10);
		}

		public static void ExpandKeyForDecryption192(ref uint[] ExpandedKey)
		{
			InvMixRoundKeys(ExpandedKey, 12);
		}

		public static void ExpandKeyForDecryption256(ref uint[] ExpandedKey)
		{
			InvMixRoundKeys(ExpandedKey, 14);
		}

		/// <summary>
		/// Key must come from ExpandKeyForEncryption128; Nr = 10 reads words 0 to 43.
		/// </summary>
		public static void Encrypt128(byte[] InBuf, uint[] Key, out byte[] OutBuf)
		{
			EncryptBlock(InBuf, Key, 10, out OutBuf);
		}

		public static void Encrypt192(byte[] InBuf, uint[] Key, out byte[] OutBuf)
		{
			EncryptBlock(InBuf, Key, 12, out OutBuf);
		}

		public static void Encrypt256(byte[] InBuf, uint[] Key, out byte[] OutBuf)
		{
			EncryptBlock(InBuf, Key, 14, out OutBuf);
		}

		public static void Decrypt128(byte[] InBuf, uint[] Key, out byte[] OutBuf)
		{
			DecryptBlock(InBuf, Key, 10, out OutBuf);
		}

		public static void Decrypt192(byte[] InBuf, uint[] Key, out byte[] OutBuf)
		{
			DecryptBlock(InBuf, Key, 12, out OutBuf);
		}

		public static void Decrypt256(byte[] InBuf, uint[] Key, out byte[] OutBuf)
		{
			DecryptBlock(InBuf, Key, 14, out OutBuf);
		}
	}
}
