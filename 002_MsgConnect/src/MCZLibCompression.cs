/*
 * Compresses and decompresses byte arrays through the native ZLib compress2 and uncompress
 * functions, as a designer component that implements MCBaseCompression. Both directions return the
 * input unchanged and report failure when the data is empty or null.
 */
namespace MsgConnect
{
	using System;
	using System.ComponentModel;
	using System.Drawing;
	using System.Runtime.InteropServices;


	[ToolboxBitmap(typeof(MsgConnect.MCZLibCompression))]
	public class MCZLibCompression : Component, MCBaseCompression
	{
		private int FCompressionLevel;		
		[DllImport("ZLib.dll")]
		private static extern int compress2([In, Out] byte[] dest, ref uint destLen, byte[] source, uint sourceLen, int level);

		[DllImport("ZLib.dll")]
		private static extern int uncompress([In, Out] byte[] dest, ref uint destLen, byte[] source, uint sourceLen);

		public void Compress(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, out bool Success) 
		{
			if ((InDataSize == 0) || (InData == null))
			{
				OutData = InData;
				OutDataSize = InDataSize;
				Success = false;
				return;
			}
			Success = true;
			// Sizes the output buffer at 2% over the input plus 12 bytes; for example, 1000 bytes
			// gives 1032. compress2 then lowers Size to the bytes it wrote, and only those are
			// copied out.
			uint Size = (uint) Math.Round(InDataSize * 1.02 + 12.0, 0);
			byte[] Buffer = new byte[Size];
			int Res = compress2(Buffer, ref Size, InData, (uint) InDataSize, CompressionLevel);
			OutData = new byte[Size];
			Array.Copy(Buffer, 0, OutData, 0, (int) Size);
			OutDataSize = (int) Size;
		}

		public void Decompress(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, int TransformID, out bool success)
		{
			if (InDataSize == 0 || InData == null)
			{
				OutData = InData;
				OutDataSize = InDataSize;
				success = false;
			}
			else
			{
				int result;
				byte[] OutputBuffer;
				long Multiplier = 1;
				uint OutputSize;
				// deflate cannot expand data by more than 1032:1
				long MaxOutputSize = Math.Min((long)InDataSize * 1032L + 8192L, 0x7FFFFFC7L);
				// Retries with a buffer doubled from 8192 while uncompress returns -5, zlib's
				// buffer-too-small code. For 100 input bytes the cap is 111392, so sizes run 8192,
				// 16384, 32768, 65536, then 111392.
				do 
				{
					OutputBuffer = null;
					long BufferSize = Math.Min(8192L * Multiplier, MaxOutputSize);
					OutputBuffer = new Byte[BufferSize];
					OutputSize = (uint)OutputBuffer.Length;
					result = uncompress(OutputBuffer, ref OutputSize, InData, (uint)InDataSize);
					Multiplier *= 2;
				} while (result == -5 && OutputBuffer.Length < MaxOutputSize);
				// Any result other than 0, zlib's success code, returns the input unchanged with
				// success false.
				if (result != 0)
				{
					OutData = InData;
					OutDataSize = InDataSize;
					success = false;
					return;
				}
				OutData = new Byte[OutputSize];
				Array.Copy(OutputBuffer, 0, OutData, 0, (int)OutputSize);
				OutDataSize = (int)OutputSize;
				success = true;
			}
		}

		public int GetID() 
		{
			return 1;
		}

		public int CompressionLevel
		{
			get { return this.FCompressionLevel; }
			set 
			{
				// Levels outside 0..9 throw MCError; until set, the field holds 0.
				if ((value < 0) || (value > 9))
				{
					throw new MCError("Compression level must be in range 0..9");
				}
				if (this.FCompressionLevel != value)
				{
					this.FCompressionLevel = value;
				}
			}
		}
	}
}
