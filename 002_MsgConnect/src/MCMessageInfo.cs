/*
 * Wraps a message with what is needed to route and track it: sender and destination names, queue,
 * credentials, state, timing, callbacks, reply event, transport and encoded form. WriteToStream
 * and ReadFromStream move a fixed 128-byte header in both directions. The payload bytes in
 * Message.Data are not written by these methods; the header carries only DataSize.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;

namespace MsgConnect
{
	public class MCMessageInfo : ICloneable
	{
		public object Track = null;
		public DateTime Time;
		public MCMessage Message;
		public MCMessageCredentials Credentials;
		public long OrigID;
		public bool IsSendMsg;
		public string SMessenger;
		public string DMessenger;
		public string DQueue;
		public string URL;
		public int MCError;
		public MCMessageState State;
		public AutoResetEvent ReplyFlag;
		public MCBaseTransport Transport;
		public object UserData;
		public uint StartTime;
		public uint Timeout;
		public MCNotifyProc NotifyProc;
		public MCNotifyProc TimeoutProc;
		public MCErrorProc ErrorProc;
		public MCTransactCmd TransactCmd;
		public int TransactID;
		public string RecvPath;
		public string RouteTo;

		public bool Intermed;
		public bool Sent = false;
		public MCMessageState OldState = MCMessageState.imsNone;
		public long ConnID = 0;
		public byte[] EncodedMsg;
		public int EncodedLen;
		public int EncryptID;
		public int CompressID;
		public int SealID;

		#region | PUBLIC CONSTRUCTION |

		public MCMessageInfo()
		{
			Message = new MCMessage();
			Credentials = new MCMessageCredentials();
			RecvPath = "";
			RouteTo = "";
			NotifyProc = null;
			TimeoutProc = null;
			ErrorProc = null;
			Timeout = 0;
			DQueue = "";
			State = MCMessageState.imsQueued;
			Intermed = false;
			Sent = false;
		}

		/// <summary>
		/// Gives the message a new ID from MCMessenger.GetMsgID and writes that ID back into the
		/// caller's message. The stored copy is a clone whose payload is resized to DataSize: with
		/// DataSize 10 and a 4-byte Data array, the first 4 bytes are copied and the rest stay
		/// zero. State is not set here, so it keeps the enum's zero value.
		/// </summary>
		public MCMessageInfo(ref MCMessage Msg)
		{
			Message = new MCMessage();
			Message.MsgID = MCMessenger.GetMsgID();
			Time = DateTime.Now;
			Msg.MsgID = Message.MsgID;
			Message = (MCMessage)Msg.Clone();
			Message.Data = null;
			if (Message.DataSize>0)
			{
				Message.Data = new byte[Message.DataSize];
				Array.Copy(Msg.Data, Message.Data, Math.Min(Msg.Data.Length, Message.DataSize));
			}

			Credentials = new MCMessageCredentials();
			RecvPath = "";
			RouteTo = "";
			DQueue = "";
			NotifyProc = null;
			TimeoutProc = null;
			ErrorProc = null;
			Timeout = 0;
		}


		~MCMessageInfo()
		{
			if (Message.Data!=null)
			{
				Message.Data = null;
			}
			ReplyFlag=null;
		}
		#endregion
		#region | METHODS |

		/// <summary>
		/// Copies routing, message, credentials and callbacks. Track, Sent, OldState, ConnID, the
		/// encoded buffer and the encryption, compression and seal IDs keep the defaults of the
		/// parameterless constructor. ReplyFlag and Transport are shared, not copied.
		/// </summary>
		public object Clone()
		{
			MCMessageInfo LClone = new MCMessageInfo();

			LClone.Credentials = Credentials!=null ? (MCMessageCredentials)Credentials.Clone() : null;
			LClone.DMessenger = DMessenger!=null ? (string)DMessenger.Clone() : null;
			LClone.DQueue = DQueue!=null ? (string)DQueue.Clone() : null;
			LClone.IsSendMsg = IsSendMsg;
			LClone.MCError = MCError;
			LClone.Message = (MCMessage)Message.Clone();
			LClone.SMessenger = SMessenger!=null ? (string)SMessenger.Clone() : null;
			LClone.URL = URL!=null ? (string)URL.Clone() : null;
			LClone.NotifyProc = NotifyProc;
			LClone.OrigID = OrigID;
			LClone.ReplyFlag = ReplyFlag;
			LClone.State = State;
			LClone.Time = Time;
			LClone.UserData = UserData;
			LClone.Transport = Transport;
			LClone.StartTime = StartTime;
			LClone.Timeout = Timeout;
			LClone.TimeoutProc = TimeoutProc;
			LClone.ErrorProc = ErrorProc;
			LClone.TransactCmd = TransactCmd;
			LClone.TransactID = TransactID;
			LClone.RecvPath = RecvPath;
			LClone.RouteTo = RouteTo;
			LClone.Intermed = Intermed;

			return LClone;
		}
		/// <summary>
		/// Reads in exactly the order WriteToStream writes. The reader is not disposed, so the
		/// stream stays open, positioned just past the header.
		/// </summary>
		public void ReadFromStream(MemoryStream Stream)
		{
			BinaryReader rd;
			rd = new BinaryReader(Stream, Encoding.Default);
			Time = Utils.ToDateTime(rd.ReadDouble());
			OrigID=rd.ReadInt64();
			// Any non-zero value reads back as true.
			if (rd.ReadInt32()==0) IsSendMsg=false; else IsSendMsg=true;

			byte[] LQueue = rd.ReadBytes(32);
			// Strips the trailing zero padding from the fixed 32-byte field.
			DQueue = Encoding.ASCII.GetString(LQueue, 0, LQueue.Length).TrimEnd('\0');

			Credentials.UserName = rd.ReadBytes(16);
			Credentials.Password = rd.ReadBytes(16);

			MCError = rd.ReadInt32();
			State = (MCMessageState)rd.ReadInt32();
			this.Message.TransactCmd = (MCTransactCmd)rd.ReadSByte();

			Message.TransactID = rd.ReadInt16();
			Message.Priority = rd.ReadSByte();
			Message.MsgID = rd.ReadInt64();
			Message.MsgCode = rd.ReadInt32();
			Message.Result = rd.ReadInt32();
			Message.Param1 = rd.ReadInt32();
			Message.Param2 = rd.ReadInt32();
			Message.DataType = (MCBinDataType)rd.ReadInt32();
			Message.DataSize = rd.ReadInt32();
			rd=null;
		}
		/// <summary>
		/// The layout is 8 bytes time, 8 OrigID, 4 flag, 32 queue, 16 + 16 credentials, 4 error, 4
		/// state, 1 + 2 + 1 for command, transaction ID and priority, 8 message ID, and six 4-byte
		/// fields: 128 bytes in all.
		/// </summary>
		public void WriteToStream(MemoryStream Stream)
		{
			BinaryWriter wr;
			wr = new BinaryWriter(Stream, Encoding.Default);
			wr.Write(Utils.FromDateTime(Time));
			wr.Write(OrigID);
			if (IsSendMsg) wr.Write(1); else wr.Write(0);

			// Queue names are zero-padded to 32 bytes; a name longer than 32 ASCII characters
			// makes GetBytes throw.
			byte[] LQueue = new byte[32];
			if (DQueue!=null) Encoding.ASCII.GetBytes(DQueue, 0, DQueue.Length, LQueue, 0);
			wr.Write(LQueue, 0, 32);
			// Missing credential arrays become zeros; each array needs at least 16 bytes, and only
			// the first 16 are written.
			if (Credentials.UserName == null)
				Credentials.UserName = new byte[16];
			wr.Write(Credentials.UserName, 0, 16);
			if (Credentials.Password == null)
				Credentials.Password = new byte[16];
			wr.Write(Credentials.Password, 0, 16);
			wr.Write(MCError);
			wr.Write((int)State);
			wr.Write((sbyte)Message.TransactCmd);
			wr.Write(Message.TransactID);
			wr.Write(Message.Priority);
			wr.Write(Message.MsgID);
			wr.Write(Message.MsgCode);
			wr.Write(Message.Result);
			wr.Write(Message.Param1);
			wr.Write(Message.Param2);
			wr.Write((int)Message.DataType);
			wr.Write(Message.DataSize);
			wr.Flush();
			wr=null;
		}

		#endregion
	}
}
