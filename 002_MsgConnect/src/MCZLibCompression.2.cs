using System;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Drawing;

namespace MsgConnect
{
	[ToolboxBitmap(typeof(MCZLibCompression))]
	public class MCZLibCompression : Component, MCBaseCompression
	{
		[DllImport("ZLib.dll", EntryPoint="compress2")]
		private static extern int  compress2([In][Out][MarshalAs(UnmanagedType.LPArray, SizeParamIndex=1)] byte[] dest, ref uint destLen, byte[] source, uint sourceLen, int level);

		[DllImport("ZLib.dll", EntryPoint="uncompress")]
		private static extern int  uncompress([In][Out][MarshalAs(UnmanagedType.LPArray, SizeParamIndex=1)] byte[] dest, ref uint destLen, byte[] source, uint sourceLen);


		public void Compress(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, out bool Success)
		{
			if (InDataSize == 0 || InData == null)
			{
				OutData = InData;
				OutDataSize = InDataSize;
				Success = false;
			}
			else
			{
				Success = true;
				uint CompressedSize = (uint)Math.Round(InDataSize * 1.02 + 12, 0);
				byte[] OutputBuffer = new Byte[CompressedSize];
				int result = compress2(OutputBuffer, ref CompressedSize, InData, (uint)InDataSize, CompressionLevel);
				OutData = new Byte[CompressedSize];
				Array.Copy(OutputBuffer, 0, OutData, 0, (int)CompressedSize);
				OutDataSize = (int)CompressedSize;
			}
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
				do 
				{
					OutputBuffer = null;
					long BufferSize = Math.Min(8192L * Multiplier, MaxOutputSize);
					OutputBuffer = new Byte[BufferSize];
					OutputSize = (uint)OutputBuffer.Length;
					result = uncompress(OutputBuffer, ref OutputSize, InData, (uint)InDataSize);
					Multiplier *= 2;
				} while (result == -5 && OutputBuffer.Length < MaxOutputSize);
				if (result == -5)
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

		private int FCompressionLevel;
		public int CompressionLevel
		{
			get
			{
				return FCompressionLevel;
			}
			set
			{
				if (value < 0 || value > 9)
					throw new MCError("Compression level must be in range 0..9");
				if (this.FCompressionLevel != value)
					this.FCompressionLevel = value;
			}
		}
	}
}
