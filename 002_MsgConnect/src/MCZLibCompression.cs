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
		private static extern int compress2([In, Out] [MarshalAs(UnmanagedType.LPArray, SizeParamIndex=1)] byte[] dest, ref uint destLen, byte[] source, uint sourceLen, int level);

		[DllImport("ZLib.dll")]
		private static extern int uncompress([In, Out] [MarshalAs(UnmanagedType.LPArray, SizeParamIndex=1)]byte[] dest, ref uint destLen, byte[] source, uint sourceLen);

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
			uint Size = (uint) Math.Round(InDataSize * 1.02 + 12.0, 0);
			byte[] Buffer = new byte[Size];
			int Res = compress2(Buffer, ref Size, InData, (uint) InDataSize, CompressionLevel);
			OutData = new byte[Size];
			Array.Copy(Buffer, 0, OutData, 0, (int) Size);
			OutDataSize = (int) Size;
		}

		public void Decompress(string Remote, byte[] InData, int InDataSize, out byte[] OutData, out int OutDataSize, int TransformID, out bool success) 
		{
			if ((InDataSize == 0) || (InData == null))
			{
				OutData = InData;
				OutDataSize = InDataSize;
				success = false;
				return;
			}

			int Res;
			byte[] Buffer;
			int Mult = 1;
			uint UsedBytes;

			do
			{
				//clear the buffer
				Buffer = null;
				Buffer = new byte[8192 * Mult];
				UsedBytes = (uint) Buffer.Length;
				Res = uncompress(Buffer, ref UsedBytes, InData, (uint) InDataSize);
				Mult++;
			} while (Res == -5);
			OutData = new byte[UsedBytes];
			Array.Copy(Buffer, 0, OutData, 0, (int) UsedBytes);
			OutDataSize = (int) UsedBytes;
			success = true;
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
