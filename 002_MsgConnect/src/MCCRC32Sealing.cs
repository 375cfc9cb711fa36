using System;
using System.ComponentModel;

namespace MsgConnect
{
	[System.Drawing.ToolboxBitmap(typeof(MsgConnect.MCCRC32Sealing))]
	public class MCCRC32Sealing : Component, MCBaseSealing, MCBaseTransformer
	{
		public MCCRC32Sealing()
		{}
		public int GetID()
		{
			int Result;
			Result = 3;
			return Result;
		} 
		public const byte SizeOfInt32 = 4;
		private static int[] Ccitt32Table = new int[256];
		private static bool CRCTableBuilt = false;
		public static uint CRC32_POLYNOMIAL = 0;
		public static void BuildCRCTable()
		{
			int i;
			for (int crcindex = 0; crcindex < 256; crcindex++)
			{
				uint crc = (uint) crcindex;
				for (i = 8; i > 0; i--)
				{
					if ((crc & 1) > 0)
						crc = (crc >> 1) ^ CRC32_POLYNOMIAL;
					else
						crc = crc >> 1;
				}
				Ccitt32Table[crcindex] = unchecked((int) crc);
			}
			CRCTableBuilt = true;
		}
		public static int crc32(int crc, byte c)
		{
			int result = (crc >> 8) & 0x00FFFFFF;
			int idx = (crc ^ c) & 0xFF;
			result = result ^ Ccitt32Table[idx];
			return result;
		}
		public static int CRCBuffer(int InitialCRC, byte[] Buffer)
		{
			if (! CRCTableBuilt)
				BuildCRCTable();
			int idx;
			int result = InitialCRC;
			for (idx = 0; idx < Buffer.Length; idx++)
			{
				result = crc32(result, Buffer[idx]);
			}
			return result;
		}
		/// <summary>
		/// Perform sealing of inbound buffer data and return sealed buffer data
		/// </summary>
		/// <param name="InData">Inbound data buffer</param>
		/// <param name="InDataSize">Number of valid bytes in InData buffer</param>
		/// <param name="OutData">out Parameter to return sealed data buffer</param>
		/// <param name="OutDataSize">out Parameter to return size of valid data in OutData buffer</param>
		public void Seal(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, out bool Success)
		{
			Success = true;
			if (InData == null || InDataSize == 0)
			{
				OutData = InData;
				OutDataSize = InDataSize;
				return;
			}
			OutDataSize = InDataSize+SizeOfInt32;
			OutData = new byte[unchecked((uint) OutDataSize)];
			if (InData.Length > InDataSize) Array.Resize(ref InData, InDataSize);   // the CRC covers only the bytes sent
			int crc = CRCBuffer(1, InData);
			// store the 4 bytes of the CRC at the head of the buffer, followed by the data
			for (int i = 0; i < SizeOfInt32; i++)
			{
				OutData[i] = System.Convert.ToByte((crc >> (i*8)) & 0xFF);
			}
			Array.Copy(InData, 0, OutData, SizeOfInt32, InDataSize);
			InData = null;
			Success = true;
		}
		/// <summary>
		/// Perform UnSealing of inbound buffer data and return Unsealed buffer data
		/// </summary>
		/// <param name="InData">Inbound data buffer</param>
		/// <param name="InDataSize">Number of valid bytes in InData buffer</param>
		/// <param name="OutData">out Parameter to return unsealed data buffer</param>
		/// <param name="OutDataSize">out Parameter to return size of valid data in OutData buffer</param>
		/// <param name="Success">out Parameter to indicate whether the checksum matched</param>
		public void UnSeal(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, int TransformID, out bool Success)
		{
			if (InData == null || InDataSize == 0)
			{
				OutData = InData;
				OutDataSize = InDataSize;
				Success = true;
				return;
			}
			if (InDataSize < SizeOfInt32 || InDataSize > InData.Length)
			{
				OutData = null;
				OutDataSize = 0;
				Success = false;
				return;
			}
			OutDataSize = InDataSize-SizeOfInt32;
			OutData = new byte[unchecked((uint) OutDataSize)];
			Array.Copy(InData, SizeOfInt32, OutData, 0, OutDataSize);
			int localcrc = CRCBuffer(1, OutData);
			// read the 4 bytes of the CRC from the sealing head
			int packetcrc = InData[3];
			for (int i = 2; i >= 0; --i)
			{
				packetcrc = packetcrc << 8;
				packetcrc |= InData[i];
			}
			Success = (localcrc == packetcrc);
			Array.Copy(InData, SizeOfInt32, OutData, 0, OutDataSize);
			InData = null;
		}
	}
}
