using System;

namespace MsgConnect
{
	// This component calculates the adler32 checksum
	// in accordance with RFC 1950
	[System.Drawing.ToolboxBitmapAttribute(typeof(MCAdlerSealing))]
	public class MCAdlerSealing : System.ComponentModel.Component, MCBaseSealing, MCBaseTransformer
	{
		// Constants and static members

		public static int ADLER_PRIME = 65521;

		public static byte SizeOfInt32 = 4;

		// Adds a byte to the running checksum
		public static int Adler(int c, byte b)
		{
			int s1 = ((((c & 0xffff) & 0xffff) + (b & 0xff)) % ADLER_PRIME);
			return (((((c >>  16) & 0xffff) & 0xffff) + s1) % ADLER_PRIME) << 16 | s1;
		}
		// Adds all the bytes in a buffer to the checksum
		public static int AdlerBuffer(int InitialAdler, byte[] Buffer)
		{
			int Result = InitialAdler;

			for (int i = 0; i < Buffer.Length; i++)
			{
				Result = Adler (Result, Buffer[i]);
			}

			return Result;
		}

		// MCBaseTransformer Implementation
		public int GetID()
		{
			return 1;
		}

		public MCAdlerSealing()
		{
		}

		// Calculates the adler32 of the whole packet
		// and prepends it before the packet
		public void Seal(
			string Remote, 
			byte[] InData, 
			int InDataSize, 
			out byte[] OutData, 
			out int OutDataSize, 
			out bool Success)
		{
			// Sanity check
			if (InData==null || InDataSize==0)
			{
				// Bad parameters
				OutData = InData;
				OutDataSize = InDataSize;
				Success = false;
				return;
			}

			OutDataSize = InDataSize + SizeOfInt32;
			OutData = new byte[OutDataSize]; 

			// Calculate the checksum of the bytes sent
			if (InData.Length > InDataSize) Array.Resize(ref InData, InDataSize);
			int AdlerValue = AdlerBuffer (1, InData);

			// Copy in the adler
			for (int i = 0; i < SizeOfInt32; i++)
			{
				OutData[i] = (byte) ((AdlerValue >> (i*8)) & 0xff);
			}

			// Copy the packet
			Array.Copy (InData, 0, OutData, SizeOfInt32, InDataSize);
			
			// Free the memory
			InData = null;

			// Set Success
			Success = true;
		}

		public void UnSeal(
			string Remote, 
			byte[] InData, 
			int InDataSize, 
			out byte[] OutData, 
			out int OutDataSize,
			int TransformID, 
			out bool Success)
		{
			// Sanity check
			if (InData==null || InDataSize < SizeOfInt32)
			{
				// Bad parameters
				OutData = InData;
				OutDataSize = InDataSize;
				Success = false;
				return;
			}

			// OutDataSize is equal to InDataSize - size of the AdlerValue
			OutDataSize = InDataSize - SizeOfInt32;

			OutData = new byte [OutDataSize];
			
			// Copy the packet
			Array.Copy (InData, SizeOfInt32, OutData, 0, OutDataSize);
			
			// Calculate the checksum
			int AdlerValue = AdlerBuffer (1, OutData);
			
			// Compare values
			int RAdlerValue = InData [3];
			RAdlerValue = (RAdlerValue << 8) | InData [2];
			RAdlerValue = (RAdlerValue << 8) | InData [1];
			RAdlerValue = (RAdlerValue << 8) | InData [0];

			Success = AdlerValue == RAdlerValue;

			// Copy the packet
			Array.Copy (InData, SizeOfInt32, OutData, 0, OutDataSize);

			// Free the memory
			InData = null;
		}
	}
}
