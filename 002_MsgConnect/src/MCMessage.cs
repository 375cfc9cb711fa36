/*
 * Holds one message: an ID, a code that selects handlers, a transaction command and ID, a
 * priority, a result, two integer parameters and an optional typed binary payload whose length is
 * kept in DataSize. Clone copies every field and gives the copy its own payload array.
 */
using System;

namespace MsgConnect
{
	public class MCMessage:ICloneable
	{
		public long   MsgID;
		public int    MsgCode;
		public MCTransactCmd TransactCmd;
		public short  TransactID;
		public sbyte  Priority;
		public int    Result;
		public int    Param1;
		public int    Param2;
		public MCBinDataType DataType;
		public int    DataSize;
		public byte[] Data;

		#region | PUBLIC CONSTRUCTION |

		public MCMessage()
		{
			MsgCode=0;
			TransactCmd=MCTransactCmd.itcNormal;
			Priority=0;
			Result=0;
			Param1=0;
			Param2=0;
			DataSize = 0;
			Data = null;
		}

		#endregion

		#region | METHODS |

		public object Clone()
		{
			MCMessage LClone = new MCMessage();
			if (Data!=null) 
				LClone.Data = (byte[])Data.Clone(); 
			else
				LClone.Data=null;
			LClone.DataSize = DataSize;
			LClone.DataType = DataType;
			LClone.MsgCode = MsgCode;
			LClone.TransactCmd = TransactCmd;
			LClone.TransactID = TransactID;
			LClone.Priority = Priority;
			LClone.MsgID = MsgID;
			LClone.Param1 = Param1;
			LClone.Param2 = Param2;
			LClone.Result = Result;
					
			return LClone;
		} 


		/// <summary>
		/// Returns a fixed 32 for every instance, regardless of DataSize.
		/// </summary>
		public static int SizeOf()
		{
			return 32;
		}

#endregion
	}
}
