/*
 * Encrypts and decrypts byte buffers with AES, keeping one expanded key pair per remote name plus
 * a default pair used when a remote has no record of its own. SetKey expands a 16, 24 or 32 byte
 * key into an encryption schedule and a decryption schedule. Encrypt and Decrypt pick the 128, 192
 * or 256 bit routine from the length of the stored schedule. Encrypt writes an 8-byte header
 * holding the total output size and the original length, followed by zero-padded blocks encrypted
 * one at a time. Decrypt checks that header, decrypts each block and trims the last one back to
 * the stored length.
 */
using System;
using System.IO;
using System.Drawing;
using System.Collections;
using System.ComponentModel;

namespace MsgConnect
{
	[ToolboxBitmap(typeof(MCAESEncryption))]
	public class MCAESEncryption : Component, MCBaseEncryption, MCBaseTransformer
	{
		private const uint TAESBuffer = 16;
		private const uint FixBuffer = 16;
		/// <summary>
		/// Used for any remote without its own record; it starts with empty schedules, so both
		/// directions fail until SetKey is called with a null or empty remote.
		/// </summary>
		private MCAESKeyRecord FDefaultKeys = null;
		ArrayList FKeys = null;

		public MCAESEncryption(IContainer container) : this()
		{
			container.Add(this);
		}

		public MCAESEncryption()
		{
			FDefaultKeys = new MCAESKeyRecord();
			InitKeyRecord(FDefaultKeys);
			FKeys = new ArrayList();
		}

		~MCAESEncryption()
		{
			ClearKeys();FKeys=null;
		}

		/// <summary>
		/// Reverses Encrypt; on any size, header or key failure it returns success false with
		/// OutData null and OutDataSize 0.
		/// </summary>
		public void Decrypt(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, int TransformID, out bool success)
		{
			
			OutData=null; OutDataSize=0;


			// A valid buffer is the 8-byte header plus whole blocks, so its size modulo the block
			// size must be 8; with 16-byte AES blocks a 20-byte message becomes 40 bytes, and 40 %
			// 16 = 8.
			if ((InDataSize%AESEncryptor.cbBlock)!=(4+sizeof(int)) || InData==null) {success=false;return;}

			MCAESKeyRecord Keys = FindKeyRecord(Remote);
			if (Keys==null) Keys = FDefaultKeys;
			if (Keys.DecKey.Length==0) {success=false;return;}
			
			MemoryStream str = new MemoryStream(InData, 0, InDataSize, true, true);
			BinaryReader rd = new BinaryReader(str);

			// The first header field must repeat the buffer's own size.
			if (rd.ReadInt32()!=InDataSize) {success=false;return;}

			OutDataSize = rd.ReadInt32();
			// the last block holds at least one byte of the stored length
			if (OutDataSize<0 || OutDataSize<=(InDataSize/AESEncryptor.cbBlock-1)*AESEncryptor.cbBlock) {OutDataSize=0;success=false;return;}
			OutData = new byte[OutDataSize];
			if (OutData==null) throw new MCError(MCError.NotEnoughMemory);

			MemoryStream ostr = new MemoryStream();
			BinaryWriter wr = new BinaryWriter(ostr);
			
			byte[] LocOutData = new byte[AESEncryptor.cbBlock];
			byte[] LocInData = new byte[AESEncryptor.cbBlock];
			int LocInDataSize = AESEncryptor.cbBlock;

			// Runs InDataSize / block-size times, which equals the block count because the 8-byte
			// header is smaller than a block: 40 / 16 gives 2 blocks.
			for (int i=0;i<=((InDataSize/AESEncryptor.cbBlock)-1);i++)
			{
				// If fewer bytes than a block remain, the block buffer is zeroed and only what is
				// left is read.
				if ((str.Length - str.Position) < AESEncryptor.cbBlock)
				{
					LocInDataSize = (int)(str.Length - str.Position);
					Array.Clear(LocInData, 0, LocInData.Length);
				}
				Array.Copy(rd.ReadBytes(LocInDataSize), 0, LocInData, 0, LocInDataSize);

				switch (Keys.DecKey.Length)
				{
					case 44: AESEncryptor.Decrypt128(LocInData, Keys.DecKey, out LocOutData); break;
					case 54: AESEncryptor.Decrypt192(LocInData, Keys.DecKey, out LocOutData); break;
					case 64: AESEncryptor.Decrypt256(LocInData, Keys.DecKey, out LocOutData); break;
				}

				// Only the last block is cut to the stored length: for 20 bytes, 20 & 15 = 4 bytes
				// are kept; an exact multiple gives 0, which is treated as a full block.
				if (i==((InDataSize/AESEncryptor.cbBlock)-1))
				{
					int q = OutDataSize & (AESEncryptor.cbBlock-1);
					if (q==0) q=AESEncryptor.cbBlock;
					wr.Write(LocOutData, 0, q);
				}
				else wr.Write(LocOutData, 0, AESEncryptor.cbBlock);
			}

			ostr.Position = 0;
			ostr.Read(OutData, 0, (int)ostr.Length);
			success = true;
		}

		/// <summary>
		/// On empty input or a missing encryption key it hands back the input unchanged with
		/// Success false.
		/// </summary>
		public void Encrypt(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, out bool Success)
		{
			byte[] LocInData = new byte[AESEncryptor.cbBlock];
			byte[] LocOutData = new byte[AESEncryptor.cbBlock];

			if (InDataSize==0 || InData==null) {OutData=InData;OutDataSize=InDataSize; Success=false;return;}
			Success = true;

			MCAESKeyRecord Keys = FindKeyRecord(Remote);
			if (Keys==null) Keys = FDefaultKeys;
			if (Keys.EncKey.Length==0) {OutData=InData;OutDataSize=InDataSize; Success=false;return;}

			// Rounds the length up to whole blocks: 20 becomes 16 and then 32, and the header adds
			// 8 for 40.
			OutDataSize = InDataSize & (~(AESEncryptor.cbBlock-1));
			if ((InDataSize & (AESEncryptor.cbBlock-1))!=0) OutDataSize+=AESEncryptor.cbBlock;

			OutDataSize+=sizeof(int)*2;

			OutData = new byte[OutDataSize];
			if (OutData==null) throw new MCError(MCError.NotEnoughMemory);

			int q=0;

			MemoryStream str = new MemoryStream();
			BinaryWriter wr = new BinaryWriter(str);

			wr.Write(OutDataSize);
			wr.Write(InDataSize);
				

			for (int i=0;i<=((OutDataSize/AESEncryptor.cbBlock)-1);i++)
			{
				// The final block is cleared first so that its tail past the real data is zero
				// padding; for a 20-byte input, 4 bytes are copied.
				if (i==((OutDataSize/AESEncryptor.cbBlock)-1))
				{
					Array.Clear(LocInData, 0, LocInData.Length);
					int ss = InDataSize & (AESEncryptor.cbBlock-1);
					if (ss==0) ss=AESEncryptor.cbBlock;
					Array.Copy(InData, q, LocInData, 0, ss);
				}
				else Array.Copy(InData, q, LocInData, 0, AESEncryptor.cbBlock);

				switch (Keys.EncKey.Length)
				{
					case 44: AESEncryptor.Encrypt128(LocInData, Keys.EncKey, out LocOutData); break;
					case 54: AESEncryptor.Encrypt192(LocInData, Keys.EncKey, out LocOutData); break;
					case 64: AESEncryptor.Encrypt256(LocInData, Keys.EncKey, out LocOutData); break;
				}

				wr.Write(LocOutData, 0, AESEncryptor.cbBlock);
				q+=AESEncryptor.cbBlock;
			}

			str.Position=0;
			BinaryReader rd = new BinaryReader(str);
			// Copies the header plus all blocks into the result, 8 + 2 * 16 = 40 bytes for a
			// 20-byte input.
			rd.Read(OutData, 0, AESEncryptor.cbBlock*(((OutDataSize/AESEncryptor.cbBlock))) + ((4+sizeof(int))));
			str.Close();
		}

		protected void InitKeyRecord(MCAESKeyRecord Keys)
		{
			Keys.EncKey = new uint[0];
			Keys.DecKey = new uint[0];
		}

		/// <summary>
		/// Removes only the per-remote records; the default keys are kept.
		/// </summary>
		public void ClearKeys()
		{
			FKeys.Clear();
		}

		/// <summary>
		/// Returns null when no record matches, including for a null Remote, because string
		/// CompareTo with null is never 0.
		/// </summary>
		public MCAESKeyRecord FindKeyRecord(string Remote)
		{
			for (int i=0;i<FKeys.Count;i++)
			{
				if (((MCAESKeyRecord)FKeys[i]).Remote.CompareTo(Remote)==0) return (MCAESKeyRecord)FKeys[i];
			}
			return null;
		}


		#region MCBaseEncryption Members

		public int GetID()
		{
			return (int)MCBuiltInSet.seAES;
		}

		/// <summary>
		/// A null or empty Remote sets the default keys; any other name gets its own record,
		/// created on first use.
		/// </summary>
		public void SetKey(string Remote, byte[] Value)
		{
			MCAESKeyRecord Keys;

			if ((Remote!=null) && (Remote.Length>0))
			{
				Keys = FindKeyRecord(Remote);
				if (Keys==null) 
				{
					Keys = new MCAESKeyRecord(); 
					InitKeyRecord(Keys);
					Keys.Remote = Remote; 
					// The record is added before the key length is checked, so an invalid key for
					// a new remote leaves a record with empty schedules, and that remote then
					// fails instead of using the default keys.
					FKeys.Add(Keys);
				}
			}
			else Keys = FDefaultKeys;

			if (Value.Length==16) 
			{
				AESEncryptor.ExpandKeyForEncryption128(Value, out Keys.EncKey);

				// The decryption schedule is derived in place from a copy of the encryption
				// schedule.
				Keys.DecKey = (uint[])Keys.EncKey.Clone();
				AESEncryptor.ExpandKeyForDecryption128(ref Keys.DecKey);
			}
			else if (Value.Length==24) 
			{
				AESEncryptor.ExpandKeyForEncryption192(Value, out Keys.EncKey);
				Keys.DecKey = (uint[])Keys.EncKey.Clone();
				AESEncryptor.ExpandKeyForDecryption192(ref Keys.DecKey);
			}
			else if (Value.Length==32) 
			{
				AESEncryptor.ExpandKeyForEncryption256(Value, out Keys.EncKey);
				Keys.DecKey = (uint[])Keys.EncKey.Clone();
				AESEncryptor.ExpandKeyForDecryption256(ref Keys.DecKey);
			}
			else
				throw new MCError(MCError.InvalidEncryptionKey);

		}
		#endregion
	}
}
