/*
 * Routes messages between application code and a set of transports. Outgoing messages go through
 * DoSendMessage to the first registered transport whose address check accepts the destination,
 * optionally after the router adds a route prefix. Received messages wait in IncomingQueue until
 * GetMessage, PeekMessage or DispatchMessages hands them out, and MessageProcessed turns them into
 * replies. Finished sends collect in CompleteQueue, and DispatchCompleteMessages drains them to
 * fire callbacks or to answer forwarded messages parked in ForwardQueue. Every blocking call waits
 * on IncomingEvent and CompleteEvent and takes the lock on this before the IncomingQueue SyncRoot,
 * releasing both before calling out to queues or transports.
 */
using System;
using System.Runtime.CompilerServices;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;

namespace MsgConnect
{
	/// <summary>
	/// Gives the component its designer toolbox icon from the embedded bitmap resource.
	/// </summary>
	[ToolboxBitmap(typeof(MCMessenger), "MCMessenger.bmp")]
	public class MCMessenger : Component
	{
		// Fields
        protected System.Threading.Thread FThreadID_net;
        /// <summary>
        /// Numeric id of the constructing thread; it is only exposed through ThreadID and never
        /// compared here.
        /// </summary>
        private uint FThreadID;

		/// <summary>
		/// Optional; when set, DoSendMessage asks it to translate the part of a destination before
		/// the first "|".
		/// </summary>
		protected MCBaseRouter FRouter;

        /// <summary>
        /// Registered transports without duplicates; their order is the order DoSendMessage,
        /// cancellation and cleanup try them in.
        /// </summary>
        private System.Collections.ArrayList FTransportList;

		// Events

        protected internal System.Threading.AutoResetEvent CompleteEvent;
        /// <summary>
        /// Finished sends; always read and removed under its SyncRoot, from the front.
        /// </summary>
        protected internal System.Collections.ArrayList CompleteQueue;
		/// <summary>
		/// Milliseconds, with -1 meaning no limit; used by PostMessage, SendMessage and
		/// SendMessageCallback and copied to every transport by the MaxTimeout setter.
		/// </summary>
		protected int FMaxTimeout;
		/// <summary>
		/// Minimum milliseconds between CleanupQueues passes, 10000 by default.
		/// </summary>
		protected int FCleanupInterval;
		protected event MCValidateCredentialsEvent FOnValidateCredentials;
		/// <summary>
		/// Public wrapper over the protected event that ValidateCredentials raises.
		/// </summary>
		public event MCValidateCredentialsEvent OnValidateCredentials
		{
			add
			{
				this.FOnValidateCredentials += value;
			}
			remove
			{
				this.FOnValidateCredentials -= value;
			}
		}
        /// <summary>
        /// Named MCQueue objects that DispatchMessages delivers to, matched case-insensitively
        /// against a message's DQueue.
        /// </summary>
        protected System.Collections.ArrayList FQueues;
        /// <summary>
        /// Auto-reset event that ends the waits in GetMessage, WaitMessageEx and
        /// MsgWaitForMultipleObjects once it is signalled.
        /// </summary>
        protected internal System.Threading.AutoResetEvent IncomingEvent;
        /// <summary>
        /// Received messages; an entry in state imsWaiting is ready to be handed out, and the first
        /// such entry wins.
        /// </summary>
        protected internal System.Collections.ArrayList IncomingQueue;
        /// <summary>
        /// Received messages passed on by ForwardMessage, kept until a completion whose OrigID
        /// equals their MsgID arrives or until CleanupForwardQueue expires them.
        /// </summary>
        protected internal System.Collections.ArrayList ForwardQueue;
		/// <summary>
		/// Environment.TickCount value of the last cleanup pass.
		/// </summary>
		protected int FLastCleanup;

		// Constructors
		public MCMessenger() : base()
		{
			// Records the creating thread, which later decides who may pump and wait on messages.
			this.FThreadID_net = MCBaseConst.IntGetCurrentThreadID();
			this.FThreadID = (uint)AppDomain.GetCurrentThreadId();
            this.FQueues = new System.Collections.ArrayList();
            this.IncomingQueue = new System.Collections.ArrayList();
            this.ForwardQueue = new System.Collections.ArrayList();
            this.CompleteQueue = new System.Collections.ArrayList();
            // Both events start unsignalled; as auto-reset events each signal releases one wait.
            this.IncomingEvent = new System.Threading.AutoResetEvent(false);
            this.CompleteEvent = new System.Threading.AutoResetEvent(false);
			// -1 makes sends wait without limit until a caller sets MaxTimeout.
			this.FMaxTimeout = -1;
			this.FCleanupInterval = 10000;
			this.FLastCleanup = 0;
            this.FTransportList = new System.Collections.ArrayList();
		}

		/// <summary>
		/// Builds the messenger as above and registers it with the designer container.
		/// </summary>
		public MCMessenger(System.ComponentModel.IContainer container) : this()
		{
			//Required for Windows.Forms Class Composition Designer support
			container.Add(this);
		}

		// Destructors
		~MCMessenger()
		{
			// On finalization every received message is failed; sent (not posted) ones whose
			// transport is still registered are handed back to it so the sender sees the failure.
			MCMessageInfo Info = null;
			lock(this)
			{
				lock(this.IncomingQueue.SyncRoot)
				{
					while(this.IncomingQueue.Count > 0)
					{
						Info = (MCMessageInfo)(this.IncomingQueue[0]);
						this.IncomingQueue.RemoveAt(0);
						Info.State = MCMessageState.imsFailed;
						if(Info.IsSendMsg 
							&& this.FTransportList.IndexOf(Info.Transport) != -1)
						{
							Info.Transport.MessageProcessed(Info);
						}
						else
						{
							Info = null;
						}
					}
				}
			}

			// Pending completion callbacks run before the queues and events are released.
			this.DispatchCompleteMessages();
			this.ForwardQueue.Clear();
			this.ForwardQueue = null;
			this.IncomingQueue = null;
			this.IncomingEvent = null;
			this.CompleteQueue = null;
			this.CompleteEvent = null;
		}

		// Methods
		public static MCMessage CreateMessageSimple(int MsgCode, int Param1, int Param2)
		{
			// Builds a message carrying only a code and two integers, with no data.
			MCMessage Message = new MCMessage();
			Message.MsgCode = MsgCode;
			Message.Param1 = Param1;
			Message.Param2 = Param2;
			return Message;
		}

		/// <summary>
		/// Data is a clone, so the caller may reuse its array; bdtVar data is copied back to the
		/// sender on reply, while DoMessageProcessed drops bdtFixed data before replying.
		/// </summary>
		public static MCMessage CreateMessageFromBinary(int MsgCode, int Param1, int Param2, byte[] Binary, bool IsVarData)
		{
			MCMessage Message = new MCMessage();
			Message.MsgCode = MsgCode;
			Message.Param1 = Param1;
			Message.Param2 = Param2;
			Message.DataSize = Binary.Length;
			Message.Data = (byte[])Binary.Clone();
			if(IsVarData)
				Message.DataType = MCBinDataType.bdtVar;
			else
				Message.DataType = MCBinDataType.bdtFixed;
			return Message;
		}

		/// <summary>
		/// DataSize is the encoded byte count, not the character count; with UTF-8, "é" gives 2
		/// bytes.
		/// </summary>
		public static MCMessage CreateMessageFromText(int MsgCode, int Param1, int Param2, string Text, Encoding Encoder, bool IsVarData)
		{
			MCMessage Message = new MCMessage();
			Message.MsgCode = MsgCode;
			Message.Param1 = Param1;
			Message.Param2 = Param2;
			Message.Data = Encoder.GetBytes(Text);
			Message.DataSize = Message.Data.Length;
			if(IsVarData)
				Message.DataType = MCBinDataType.bdtVar;
			else
				Message.DataType = MCBinDataType.bdtFixed;
			return Message;
		}

		/// <summary>
		/// Maps a hex digit to its value: '0'-'9' to 0-9, letters either case from 10 up ('a' or
		/// 'A' is 10, 'F' is 15); any other character gives 0.
		/// </summary>
		private static byte CharIndex(char C)
		{
			if((int)C >= Convert.ToInt32('A') && (int)C <= Convert.ToInt32('Z'))
			{
				return (byte)((int)C - Convert.ToInt32('A') + 10);
			}
			else if((int)C >= Convert.ToInt32('a') && (int)C <= Convert.ToInt32('z'))
			{
				return (byte)((int)C - Convert.ToInt32('a') + 10);
			}
			else if((int)C >= Convert.ToInt32('0') && (int)C <= Convert.ToInt32('9'))
			{
				return (byte)((int)C - Convert.ToInt32('0'));
			}
			return 0;
		}

		/// <summary>
		/// Decodes a hex key string, decrypts it and sets CRC32_POLYNOMIAL and CheckSum from it;
		/// any length or decryption failure returns silently and changes nothing.
		/// </summary>
		public static void SetLicenseKey(string Key)
		{
			byte[] keyData;
			MessageDigest128 md5 = default(MessageDigest128);
			MCAESEncryption aes = new MCAESEncryption();

			// The byte count, half the string length, must be 8 more than a multiple of 16: 48
			// characters give 24 bytes and pass, 64 characters give 32 bytes and are rejected; an
			// odd last character is ignored.
			if((Key.Length >> 1) % 16 != 8)
			{
				return;
			}

			keyData = new byte[(int)((Key.Length >> 1))];
			for(int i = 0; i < (Key.Length >> 1); i++)
			{
				// Character 2i gives the high four bits and 2i+1 the low four, so "3F" becomes
				// 0x3F.
				keyData[i] = (byte)((CharIndex(Key[i << 1]) << 4) | CharIndex(Key[(i << 1) + 1]));
			}

			string aesData = "LOCAL:";
			// The AES key is the MD5 of the ASCII bytes of the "LOCAL:" prefix, its four 32-bit
			// words written at offsets 0, 4, 8 and 12.
			md5 = MCMD5Sealing.HashMD5(Encoding.ASCII.GetBytes(aesData), aesData.Length);
			byte[] key = new byte[16];
			
			Utils.UInt32ToBytes(md5.A, key, 0);
			Utils.UInt32ToBytes(md5.B, key, 4);
			Utils.UInt32ToBytes(md5.C, key, 8);
			Utils.UInt32ToBytes(md5.D, key, 12);

			bool DecryptResult = true;
			aes.SetKey("LOCAL:", key);
			int QSize;
			byte[] QData;
			// QData and QSize receive the plaintext; a false DecryptResult aborts before any
			// static state changes.
			aes.Decrypt("LOCAL:", keyData, keyData.Length, out QData, out QSize, aes.GetID(), out DecryptResult);
			if(!DecryptResult)
			{
				return;
			}

			keyData = QData;
			// The first four plaintext bytes replace the static CRC32 polynomial, which changes
			// every CRC computed through MCCRC32Sealing after this call.
			UInt32 polynome = Utils.BytesToUInt32(keyData, 0);
			MCCRC32Sealing.CRC32_POLYNOMIAL = polynome;

			// Bytes 4-7 hold a stored checksum; the CRC covers only bytes 8 to QSize-1.
			int KeyChecksum = Utils.BytesToInt32(keyData, 4);

			byte[] data = new byte[QSize - 8];
			Array.Copy(keyData, 8, data, 0, QSize - 8);

			int CalcCheckSum = MCCRC32Sealing.CRCBuffer(1, data);
			// CheckSum becomes the absolute difference between the stored value and the computed
			// CRC XOR NETKeyMask, so it is 0 when they agree.
			MCMessenger.CheckSum = Math.Abs((int)(KeyChecksum - (CalcCheckSum ^ (long)MCMessenger.NETKeyMask)));
			KeyChecksum = 0;

		}

		/// <summary>
		/// Drains completions, then hands each received message to the MCQueue named by its DQueue.
		/// </summary>
		public void DispatchMessages()
		{
			DispatchCompleteMessages();

			lock(this)
			{
				lock(this.IncomingQueue.SyncRoot)
				{
					// The index only advances past entries in state imsProcessing; after a
					// hand-off the same position is examined again, so it moves on once the
					// message has left the queue or changed state.
					for(int i = 0; i < this.IncomingQueue.Count; )
					{
						MCMessageInfo inMessage = (MCMessageInfo)(this.IncomingQueue[i]);
						if(inMessage.State == MCMessageState.imsProcessing)
						{
							i++;
							continue;
						}

						MCQueue dQueue;
						dQueue = this.FindQueue(inMessage.DQueue);
						if(dQueue != null)
						{
							// Both locks are released while the queue handles the message so its
							// code can call back into this messenger, then retaken in the usual
							// order, this before SyncRoot.
							Monitor.Exit(this.IncomingQueue.SyncRoot);
							Monitor.Exit(this);

							dQueue.ProcessMessage(inMessage);

							Monitor.Enter(this);
							Monitor.Enter(this.IncomingQueue.SyncRoot);
						}
						else
						{
							// With no queue of that name the message fails with
							// ERR_INVALIDMSGRECIPIENT; MessageProcessed removes it and sends the
							// failure back, reentering locks this thread already holds.
							inMessage.MCError = (int)MCErrorCode.ERR_INVALIDMSGRECIPIENT;
                            this.MessageProcessed(ref inMessage.Message);
						}
					}
				}
			}
		}

		/// <summary>
		/// Blocks until a message is waiting, servicing completions meanwhile, then marks the first
		/// waiting entry imsDispatching so it is not handed out twice and returns it through
		/// Message.
		/// </summary>
		public void GetMessage(ref MCMessage Message)
		{
			System.Threading.WaitHandle[] handles = new System.Threading.WaitHandle[2];
			this.DispatchCompleteMessages();
			Monitor.Enter(this);
			Monitor.Enter(this.IncomingQueue.SyncRoot);
			// Index of the first imsWaiting entry, or -1.
			int Result = this.HasPendingMessages(this.IncomingQueue);
			if(Result == -1)
			{
				bool TstLoop = true;
				Monitor.Exit(this.IncomingQueue.SyncRoot);
				Monitor.Exit(this);
				do
				{
					handles[0] = this.IncomingEvent;
					handles[1] = this.CompleteEvent;
					// No timeout: a completion signal only services CompleteQueue and loops, while
					// an incoming signal ends the wait.
					switch(System.Threading.WaitHandle.WaitAny(handles))
					{
						case 0:
							TstLoop = false;
							break;
						case 1:
							this.DispatchCompleteMessages();
							break;
						default:
							TstLoop = false;
							break;
					}
				}
				while(TstLoop);
			}
			else
			{
				Monitor.Exit(this);
				Monitor.Exit(this.IncomingQueue.SyncRoot);
			}
			this.DispatchCompleteMessages();
			Monitor.Enter(this);
			Monitor.Enter(this.IncomingQueue.SyncRoot);
			// The queue is checked again after waking; if nothing is waiting, Message is left
			// unchanged.
			Result = this.HasPendingMessages(this.IncomingQueue);
			if(Result != -1)
			{
				((MCMessageInfo)(this.IncomingQueue[Result])).State = MCMessageState.imsDispatching;
				Message = ((MCMessageInfo)(this.IncomingQueue[Result])).Message;
			}
			Monitor.Exit(this.IncomingQueue.SyncRoot);
			Monitor.Exit(this);
		}

		public static int CreateUniqueID()
		{
			// Interlocked.Increment returns the new counter value and 1 is added, so the first
			// call returns 2; the counter is static and shared by all messengers.
			return Interlocked.Increment(ref FUniqueID) + 1;
		}

		/// <summary>
		/// Asks the transport that delivered a received message for its source; an unknown id, a
		/// transport no longer registered or a transport exception all give "".
		/// </summary>
		public string GetMessageSource(ref MCMessage Message)
		{
			Monitor.Enter(this);
			Monitor.Enter(this.IncomingQueue.SyncRoot);
            int Index = FindMessageInQueue(Message.MsgID, this.IncomingQueue);
            if (Index != -1)
            {
                MCMessageInfo Info = (MCMessageInfo)(this.IncomingQueue[Index]);
                // Locks are released before the transport call so it cannot block other queue
                // users.
                Monitor.Exit(this.IncomingQueue.SyncRoot);
                Monitor.Exit(this);
                if (Info != null && this.FTransportList.IndexOf(Info.Transport) != -1)
                {
                    try
                    {
                        return (Info.Transport).GetMessageSource(ref Info);
                    }
                    catch (System.Exception)
                    {
                        return "";
                    }
                }
            }
            else
            {
                Monitor.Exit(this.IncomingQueue.SyncRoot);
                Monitor.Exit(this);
                return "";
            }

            return "";
		}

		/// <summary>
		/// Turns a handled received message into its reply: state from MCError, DQueue "intREPLY",
		/// and for bdtFixed data the payload is removed so the reply carries none.
		/// </summary>
		protected internal void DoMessageProcessed(MCMessageInfo Info)
		{
			if(Info.MCError == 0)
				Info.State = MCMessageState.imsComplete;
			else
				Info.State = MCMessageState.imsFailed;
			Info.DQueue = "intREPLY";
			if(Info.Message.DataType == MCBinDataType.bdtFixed)
			{
				Info.Message.Data = null;
				Info.Message.DataSize = 0;
			}
			// Only sent messages get a reply, and only while their transport is still registered;
			// posted messages are dropped.
			if(Info.IsSendMsg 
				&& this.FTransportList.IndexOf(Info.Transport) != -1)
			{
				try
				{
					// The reply is routed back along the path the message arrived by.
					Info.RouteTo = Info.RecvPath;
					Info.RecvPath = "";
					Info.Transport.MessageProcessed(Info);
				}
				catch(Exception)
				{
					// do nothing
				}
			}
			else
			{
				Info = null;
			}
		}

        /// <summary>
        /// Called once a handler is finished with a received message: a clone of the caller's
        /// message, including its Result, replaces the stored one, the entry leaves IncomingQueue
        /// and the reply is produced outside the locks; an unknown MsgID is ignored.
        /// </summary>
        public void MessageProcessed(ref MCMessage Message)
        {
            int Index;
            MCMessageInfo Info;

            Monitor.Enter(this);
            Monitor.Enter(this.IncomingQueue.SyncRoot);

            Index = FindMessageInQueue(Message.MsgID, this.IncomingQueue);
            if (-1 != Index)
            {
                Info = (MCMessageInfo)(this.IncomingQueue[Index]);
                Info.Message = (MCMessage)Message.Clone();
                this.IncomingQueue.RemoveAt(Index);
                Monitor.Exit(this.IncomingQueue.SyncRoot);
                Monitor.Exit(this);
                this.DoMessageProcessed(Info);
            }
            else
            {
                Monitor.Exit(this.IncomingQueue.SyncRoot);
                Monitor.Exit(this);
            }
        }

		/// <summary>
		/// Waits for messages or caller handles, only on the creating thread, otherwise throwing
		/// ERR_INVALIDTHREADSINK. Returns nCount when a message is ready, 0..nCount-1 for a caller
		/// handle, WAIT_TIMEOUT, or uint.MaxValue on ArgumentNullException.
		/// </summary>
		public uint MsgWaitForMultipleObjects(uint nCount, ref System.Threading.WaitHandle[] pHandles, bool fWaitAll, int dwMilliseconds)
		{
			System.Threading.WaitHandle[] handles;
			uint result = uint.MaxValue;
			if(this.FThreadID_net != MCBaseConst.IntGetCurrentThreadID())
			{
				throw new MCError((int)MCErrorCode.ERR_INVALIDTHREADSINK);
			}
			int timeLeft = dwMilliseconds;
			this.DispatchCompleteMessages();

			Monitor.Enter(this);
            Monitor.Enter(this.IncomingQueue.SyncRoot);
            if (this.HasPendingMessages(this.IncomingQueue) == -1)
            {
                // Slots 0 and 1 hold the messenger's events and caller handles follow; with nCount
                // 3 the array has 5 slots and a WaitAny result of 4 maps to caller handle 2.
                handles = new System.Threading.WaitHandle[(int)((nCount + 2))];
                handles[0] = this.IncomingEvent;
                handles[1] = this.CompleteEvent;
                int i = 2;
                while (i <= (nCount + 1))
                {
                    handles[i] = pHandles[i - 2];
                    i = i + 1;
                }
                Monitor.Exit(this.IncomingQueue.SyncRoot);
                Monitor.Exit(this);
                if (!fWaitAll)
                {
                    try
                    {
                        int startTick;
                        int waitResult;
                        int elapsed;

                        while (true)
                        {
                            startTick = Environment.TickCount;

                            // A completion signal services CompleteQueue and waits again with the
                            // elapsed time subtracted; any other result ends the loop.
                            waitResult = System.Threading.WaitHandle.WaitAny(handles, timeLeft, false);
                            if (waitResult == 0)
                            {
                                result = nCount;
                                break;
                            }

                            if (waitResult != 1)
                                break;

                            this.DispatchCompleteMessages();
                            elapsed = Environment.TickCount;
                            // Handles TickCount wrapping around between the two readings.
                            if(startTick > elapsed)
                                elapsed = elapsed + -1 - startTick;
                            else
                                elapsed -= startTick;
                            timeLeft -= elapsed;

                            // With -1 the remaining time is reset each round so the wait never
                            // runs out.
                            if (dwMilliseconds == -1)
                            {
                                timeLeft = dwMilliseconds;
                            }
                            else if (timeLeft < 0)
                            {
                                result = MCBaseConst.WAIT_TIMEOUT;
                                break;
                            }
                        }

                        if (waitResult > 1 && waitResult <= nCount + 1)
                        {
                            result = (uint)(waitResult - 2);
                        }
                        else if (waitResult == WaitHandle.WaitTimeout)
                        {
                            result = MCBaseConst.WAIT_TIMEOUT;
                        }
                    }
                    catch (System.ArgumentNullException)
                    {
                        result = uint.MaxValue;
                    }
                }
                else
                {
                    try
                    {
                        // WaitAll also needs both messenger events signalled, and success reports
                        // nCount.
                        if (System.Threading.WaitHandle.WaitAll(handles, dwMilliseconds, false))
                        {
                            result = nCount;
                        }
                        else
                        {
                            result = MCBaseConst.WAIT_TIMEOUT;
                        }
                    }
                    catch (System.ArgumentNullException)
                    {
                        result = uint.MaxValue;
                    }
                }
            }
            else
            {
                Monitor.Exit(this.IncomingQueue.SyncRoot);
                Monitor.Exit(this);
                // A message is already waiting, so no wait happens.
                result = nCount;
            }

			return result;
		}

		/// <summary>
		/// Non-blocking look at the first waiting message; its state is not changed, so repeated
		/// calls return the same message until it is taken.
		/// </summary>
		public bool PeekMessage(ref MCMessage Message)
		{
			this.DispatchCompleteMessages();
			Monitor.Enter(this);
			Monitor.Enter(this.IncomingQueue.SyncRoot);
			try
			{
				// A zero wait clears any pending IncomingEvent signal so a later wait does not
				// wake for a message already seen here.
				this.IncomingEvent.WaitOne(0, false);

				int Result = this.HasPendingMessages(this.IncomingQueue);
				if(Result != -1)
				{
					Message = ((MCMessageInfo)(this.IncomingQueue[Result])).Message;
					return true;
				}
				else
				{
					return false;
				}
			}
			finally
			{
				Monitor.Exit(this.IncomingQueue.SyncRoot);
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Fire-and-forget send; with FMaxTimeout at -1 the cast to uint gives uint.MaxValue.
		/// </summary>
		public void PostMessage(string Destination, MCMessage Message, MCMessageCredentials Credentials)
		{
			SendMessageTimeoutCallback(Destination, Message, (uint)this.FMaxTimeout, null, null, null, 0, Credentials);
		}

		/// <summary>
		/// Synchronous send that keeps dispatching received messages while waiting; returns the
		/// reply's Result and throws MCC_ERR_MSGTIMEOUT if no reply comes within MaxTimeout.
		/// </summary>
		public int SendMessage(string Destination, ref MCMessage Message, MCMessageCredentials Credentials)
		{
			int ReplyCode;
			if(SendMessageTimeout(Destination, ref Message, this.FMaxTimeout, false, Credentials, out ReplyCode))
			{
				return ReplyCode;
			}
			else
			{
				throw new MCError((int)MCNetErrorCode.MCC_ERR_MSGTIMEOUT);
			}
		}

		public void SendMessageCallback(string Destination, MCMessage Message, MCNotifyProc CompletionProc, object UserData, MCMessageCredentials Credentials)
		{
			SendMessageTimeoutCallback(Destination, Message, (uint)this.FMaxTimeout, CompletionProc, null, null, UserData, Credentials);
		}

		/// <summary>
		/// Asynchronous send: Info has no ReplyFlag, and the outcome is reported later by
		/// DispatchCompleteMessages through the completion, timeout or error callback that matches
		/// the final state.
		/// </summary>
		public void SendMessageTimeoutCallback(string Destination, MCMessage Message, System.UInt32 Timeout, MCNotifyProc CompletionProc, MCNotifyProc TimeoutProc, MCErrorProc ErrorProc, object UserData, MCMessageCredentials Credentials)
		{
			MCMessageInfo Info;
			Info = new MCMessageInfo(ref Message);
			Info.OrigID = GetOrigID();
			Info.NotifyProc = CompletionProc;
			Info.UserData = UserData;
            Info.ReplyFlag = null;
            Info.IsSendMsg = true;
			Info.Timeout = Timeout;
			Info.TimeoutProc = TimeoutProc;
			Info.StartTime = (uint)Environment.TickCount;
			Info.ErrorProc = ErrorProc;

			if(Credentials != null)
			{
				// Credentials are copied into the info's own arrays, so the caller's object is not
				// kept; CopyTo needs the destination arrays to be at least as long.
				Credentials.UserName.CopyTo(Info.Credentials.UserName, 0);
				Credentials.Password.CopyTo(Info.Credentials.Password, 0);
			}
			else
			{
				Info.Credentials.Password.Initialize();
				Info.Credentials.UserName.Initialize();
			}

			try
			{
				// Delivery errors from DoSendMessage reach the caller unchanged.
				this.DoSendMessage(Destination, Info);
			}
            catch (System.Exception)
            {
                Info = null;
                throw;
            }
		}

		/// <summary>
		/// Sends and waits on Info.ReplyFlag for up to Timeout ms, -1 meaning forever. Returns true
		/// with MsgResult set once the reply arrives; on timeout it cancels the message at its
		/// transport and returns false.
		/// </summary>
		public bool SendMessageTimeout(string Destination, ref MCMessage Message, int Timeout, bool Block, MCMessageCredentials Credentials, out int MsgResult)
		{
			MCMessageInfo Info;
			int timeLeft;
			long baseTime;
			long dtime;

			bool FireProc;
			bool WaitForever;
			WaitHandle[] handles = new System.Threading.WaitHandle[3];
			FireProc = false;

			Info = new MCMessageInfo(ref Message);
            Info.OrigID = GetOrigID();
            Info.ReplyFlag = new AutoResetEvent(false);
            Info.IsSendMsg = true;

			if(Credentials != null)
			{
				Credentials.UserName.CopyTo(Info.Credentials.UserName, 0);
				Credentials.Password.CopyTo(Info.Credentials.Password, 0);
			}
			else
			{
				Info.Credentials.Password.Initialize();
				Info.Credentials.UserName.Initialize();
			}

			try
			{
				this.DoSendMessage(Destination, Info);
			}
            catch (System.Exception)
            {
                Info = null;
                throw;
            }

			timeLeft = Timeout;
			WaitForever = (Timeout == -1);

			do
			{
				baseTime = System.DateTime.Now.Ticks;
				int Result = 0;

                // On the creating thread the wait also wakes for incoming and completion signals
                // so those are serviced while waiting; other threads wait only on ReplyFlag.
                if (this.FThreadID_net == System.Threading.Thread.CurrentThread)
				{
					handles[0] = Info.ReplyFlag;
					handles[1] = this.IncomingEvent;
					handles[2] = this.CompleteEvent;
					Result = System.Threading.WaitHandle.WaitAny(handles, timeLeft, false);
				}
				else
				{
					Result = (Info.ReplyFlag.WaitOne(timeLeft, false)) ? 0 : WaitHandle.WaitTimeout;
				}
				
				if(Result == 0)
				{
					FireProc = true;
					break;
				}
				else if(!FireProc && this.FThreadID_net != System.Threading.Thread.CurrentThread)
				{
					break;
				}

				dtime = System.DateTime.Now.Ticks;

				if(baseTime > dtime)
				{
					dtime += Int64.MaxValue - baseTime;
				}
				else
				{
					dtime -= baseTime;
				}

				// DateTime ticks are converted to milliseconds through MSEC_TO_TICKS and deducted,
				// and so is the time spent dispatching below.
				timeLeft -= (int)(dtime / MCBaseConst.MSEC_TO_TICKS);

				this.DispatchCompleteMessages();

				baseTime = System.DateTime.Now.Ticks;
				if(!Block)
					this.DispatchMessages();
				dtime = System.DateTime.Now.Ticks;

				if(baseTime > dtime)
				{
					dtime += Int32.MaxValue - baseTime;
				}
				else
				{
					dtime -= baseTime;
				}

				if(WaitForever)
				{
					timeLeft = -1;
				}
				else
				{
					timeLeft -= (int)(dtime / MCBaseConst.MSEC_TO_TICKS);
				}				
			}
			while(WaitForever || timeLeft > 0);

            // A failed reply is rethrown as MCError with its code; otherwise Result, and for
            // bdtVar messages a copy of the reply data, go back into the caller's message.
            if (FireProc)
            {
                lock (this)
                {
                    try
                    {
                        if (Info.State == MCMessageState.imsFailed)
                            throw new MCError(Info.MCError);

                        MsgResult = Info.Message.Result;
                        Message.Result = MsgResult;
                        if (MCBinDataType.bdtVar == Message.DataType)
                        {
                            Message.DataSize = Info.Message.DataSize;
                            Message.Data = null;
                            Message.Data = Info.Message.Data == null ? null : (byte[]) Info.Message.Data.Clone();
                        }
                    }
                    finally
                    {
                        lock (this.CompleteQueue.SyncRoot)
                        {
                            // Removed here because this send's completion is consumed by the
                            // caller, not by DispatchCompleteMessages.
                            this.CompleteQueue.Remove(Info);
                        }

                        Info = null;
                    }
                }
            }
            else
            {
                Info.Transport.CancelMessage(Info);
                MsgResult = 0;
            }

			return FireProc;
		}

        /// <summary>
        /// Passes a received message on to Destination. The new outgoing info gets OrigID equal to
        /// the received MsgID, so its completion later finds the parked original in ForwardQueue
        /// and answers it. Returns true only when the message was in IncomingQueue and not already
        /// forwarded.
        /// </summary>
        public bool ForwardMessage(string Destination, ref MCMessage Message, int Timeout, MCMessageCredentials Credentials)
        {
            int Index;
            MCMessageInfo InInfo, OutInfo;
            bool Immediate;

            lock (this)
            {
                lock (this.IncomingQueue.SyncRoot)
                {
                    InInfo = null;
                    lock (this.ForwardQueue.SyncRoot)
                    {
                        Index = FindMessageInQueue(Message.MsgID, this.ForwardQueue);
                        if (-1 != Index)
                            InInfo = (MCMessageInfo)(this.ForwardQueue[Index]);
                    }
                    if (InInfo == null)
                    {
                        Index = FindMessageInQueue(Message.MsgID, this.IncomingQueue);
                        if (-1 != Index)
                            InInfo = (MCMessageInfo)(this.IncomingQueue[Index]);

                        if (InInfo != null)
                        {
                            OutInfo = new MCMessageInfo(ref Message);
                            OutInfo.OrigID = Message.MsgID;
                            OutInfo.Message.MsgID = Message.MsgID;
                            OutInfo.Timeout = (uint)Timeout;
                            OutInfo.StartTime = (uint) (Environment.TickCount);
                            OutInfo.NotifyProc = null;
                            OutInfo.TimeoutProc = null;
                            OutInfo.ErrorProc = null;
                            OutInfo.UserData = null;
                            OutInfo.ReplyFlag = null;
                            OutInfo.IsSendMsg = true;

                            if (Credentials != null)
                            {
                                Credentials.UserName.CopyTo(OutInfo.Credentials.UserName, 0);
                                Credentials.Password.CopyTo(OutInfo.Credentials.Password, 0);
                            }
                            else
                            {
                                OutInfo.Credentials.Password.Initialize();
                                OutInfo.Credentials.UserName.Initialize();
                            }

                            // If delivery throws, the exception escapes before the received
                            // message leaves IncomingQueue.
                            DoSendMessage(Destination, OutInfo);
                            this.IncomingQueue.Remove(InInfo);
                            lock (this.ForwardQueue.SyncRoot)
                            {
                                this.ForwardQueue.Add(InInfo);
                            }
                            Immediate = true;
                        }
                        else
                        {
                            Immediate = false;
                        }
                    }
                    else
                    {
                        Immediate = false;
                    }
                }
            }
            return Immediate;
        }

		/// <summary>
		/// Waits up to Timeout ms for a message to be waiting; Int32.MaxValue turns off the
		/// elapsed-time check. Returns true on a message or incoming signal, false on timeout.
		/// </summary>
		public bool WaitMessageEx(int Timeout)
		{
            WaitHandle[] handles = new System.Threading.WaitHandle[2];
            double prevTime = Utils.FromDateTime(System.DateTime.Now);

			this.DispatchCompleteMessages();
			Monitor.Enter(this);
			Monitor.Enter(this.IncomingQueue.SyncRoot);

			int Result = this.HasPendingMessages(this.IncomingQueue);
			if(Result == -1)
			{
				bool tstLoop = true;
				Monitor.Exit(this.IncomingQueue.SyncRoot);
				Monitor.Exit(this);
				do
				{
					handles[0] = this.IncomingEvent;
					handles[1] = this.CompleteEvent;

					double currentTime = Utils.FromDateTime(System.DateTime.Now);
					// Utils.FromDateTime values are scaled by 86400000, so a difference of 0.00001
					// gives 864 ms; differences up to 0.0000001, about 8.6 ms, count as 0.
					int timeSpent = (currentTime > prevTime + 0.0000001) ? (int)((currentTime - prevTime) * 86400000.0 + 0.5) : 0;

					if(timeSpent > Timeout && Timeout != Int32.MaxValue)
						return false;

					int newTimeout = (Timeout != Int32.MaxValue) ? (Timeout - timeSpent) : Int32.MaxValue;

					switch(System.Threading.WaitHandle.WaitAny(handles, newTimeout, false))
					{
						case 0:
							tstLoop = false;
							break;
						case 1:
							this.DispatchCompleteMessages();
							break;
						case WaitHandle.WaitTimeout:
							return false;
						default:
							tstLoop = false;
							break;
					}
				}
				while(tstLoop);
			}
			else
			{
				Monitor.Exit(this.IncomingQueue.SyncRoot);
				Monitor.Exit(this);
			}
			this.DispatchCompleteMessages();
			return true;
		}

		public void WaitMessage()
		{
			// Int32.MaxValue skips the elapsed-time check, though each WaitAny call is still
			// bounded by that many milliseconds.
			WaitMessageEx(Int32.MaxValue);
		}

		/// <summary>
		/// Counts received messages in any state, filtered by queue name (null or empty means all,
		/// compared case-insensitively) and by an inclusive code range (0 and 0 mean all); size per
		/// message is DataSize plus MCMessage.SizeOf().
		/// </summary>
		public void GetQueueStatus(string QueueName, int MsgCodeLow, int MsgCodeHigh, out int MsgCount, out int MsgTotalSize, out int MsgMaxSize)
		{
			MsgCount = 0;
			MsgMaxSize = 0;
			MsgTotalSize = 0;

			if(QueueName != null && QueueName.Length == 0)
				QueueName = null;

			if(QueueName != null)
				QueueName = QueueName.ToLower();
	
			lock(this.IncomingQueue.SyncRoot)
			{
				for(int i = 0; i < (this.IncomingQueue.Count); i++)
				{
					MCMessageInfo Info = (MCMessageInfo)(this.IncomingQueue[i]);
					if(QueueName == null || Info.DQueue.ToLower().Equals(QueueName))
					{
						if((MsgCodeLow == 0 && MsgCodeHigh == 0) 
							|| (Info.Message.MsgCode >= MsgCodeLow && Info.Message.MsgCode <= MsgCodeHigh))
						{
							int MsgSize = Info.Message.DataSize + MCMessage.SizeOf();

							MsgTotalSize += MsgSize;
							if(MsgSize > MsgMaxSize)
							{
								MsgMaxSize = MsgSize;
							}
							MsgCount++;
						}
					}
				}
			}

			return;
		}

		/// <summary>
		/// The first transport that knows the id decides: true only if that message is still
		/// imsWaiting; if no transport knows it, or none is registered, the result is true.
		/// </summary>
		private bool GetMessageSent(long MsgID)
		{
			MCMessageInfo Info;
			bool Result = true;
			for(int i = 0; i < this.FTransportList.Count; i++)
			{
				Info = ((MCBaseTransport)(this.FTransportList[i])).GetMessageByID(MsgID);
				if(Info != null)
				{
					Result = Info.State == MCMessageState.imsWaiting;
					break;
				}
				else
					Result = true;
			}

			return Result;
		}

		// Properties
        [Browsable(false)]
        public System.Threading.Thread ThreadID_net
		{
			get
			{
				return this.FThreadID_net;
			}
		}

		[Browsable(false)]
		public uint ThreadID
		{
			get
			{
				return this.FThreadID;
			}
		}

		/// <summary>
		/// Accepts values of 0 or more, or -1; other values are ignored without error. A change is
		/// copied to every registered transport.
		/// </summary>
		[Browsable(true)]
		public int MaxTimeout
		{
			get
			{
				return this.FMaxTimeout;
			}
			set
			{
				if(value >= 0 || value == -1)
				{
					if(this.FMaxTimeout != value)
					{
						this.FMaxTimeout = value;
						for(int i = 0; i < (this.FTransportList.Count); i++)
						{
							((MCBaseTransport)(this.FTransportList[i])).MsgTimeout = value;
						}
					}
				}
			}
		}

		/// <summary>
		/// Values of 0 or less are ignored, so cleanup cannot be turned off through this setter.
		/// </summary>
		[Browsable(true)]
		public int CleanupInterval
		{
			get
			{
				return this.FCleanupInterval;
			}
			set
			{
				if(value > 0 && this.FCleanupInterval != value)
				{
					if(this.FCleanupInterval == 0 && value > 0)
					{
						FLastCleanup = Environment.TickCount;
					}
					this.FCleanupInterval = value;
				}
			}
		}

		// Other
		protected internal void AddQueue(MCQueue AQueue)
		{
            // Adding the same queue twice has no effect.
            if (this.FQueues.IndexOf(AQueue) == -1)
            {
                this.FQueues.Add(AQueue);
            }
		}

		/// <summary>
		/// Registration order is delivery priority in DoSendMessage.
		/// </summary>
		protected internal void AddTransport(MCBaseTransport ATransport)
		{
			if(this.FTransportList.IndexOf(ATransport) == -1)
			{
				this.FTransportList.Add(ATransport);
			}
		}

		/// <summary>
		/// Runs a due cleanup pass, then drains CompleteQueue from the front. A completion
		/// answering a forwarded message passes its error and a clone of its reply to the parked
		/// original, which is replied to; others fire the callback for their state.
		/// </summary>
		protected void DispatchCompleteMessages()
		{
			MCMessageInfo Info = null;
			MCMessageInfo FwdInfo = null;

			int aIndex = 0, fnIndex = 0;
			if(this.CleanupInterval > 0)
				this.CleanupQueues();

			Monitor.Enter(this.CompleteQueue.SyncRoot);
			try
			{
				while(aIndex < this.CompleteQueue.Count)
				{
					Info = (MCMessageInfo)(this.CompleteQueue[aIndex]);
					this.CompleteQueue.RemoveAt(aIndex);
					FwdInfo = null;

					Monitor.Enter(this.ForwardQueue.SyncRoot);
					fnIndex = FindMessageInQueue(Info.OrigID, this.ForwardQueue);
					if(-1 != fnIndex)
						FwdInfo = (MCMessageInfo)(this.ForwardQueue[fnIndex]);

					if(FwdInfo != null)
					{
						this.ForwardQueue.Remove(FwdInfo);
						Monitor.Exit(this.ForwardQueue.SyncRoot);
						FwdInfo.MCError = Info.MCError;
						FwdInfo.Message = (MCMessage)Info.Message.Clone();
						// The reply data now belongs to the forwarded original, so this copy is
						// emptied.
						Info.Message.DataSize = 0;
						Info.Message.Data = null;
						this.DoMessageProcessed(FwdInfo);
					}
					else
					{
						Monitor.Exit(this.ForwardQueue.SyncRoot);
						if(Info.State == MCMessageState.imsComplete)
						{
							// Callbacks run while the CompleteQueue lock is held; a state with no
							// matching callback is simply dropped.
							if(Info.NotifyProc != null)
								Info.NotifyProc(Info.UserData, ref Info.Message);
						}
						else if(Info.State == MCMessageState.imsExpired)
						{
							if(Info.TimeoutProc != null)
								Info.TimeoutProc(Info.UserData, ref Info.Message);
						}
						else if(Info.State == MCMessageState.imsFailed)
						{
							if(Info.ErrorProc != null)
								Info.ErrorProc(Info.UserData, ref Info.Message, Info.MCError);
						}
					}
				}
			}
			finally
			{
				Monitor.Exit(this.CompleteQueue.SyncRoot);
			}
		}

		/// <summary>
		/// With a router, only the part before the first "|" is translated and a non-empty result
		/// is prefixed: "net|x" translated to "r1" becomes "r1|net|x". A destination without "|" is
		/// left as it is.
		/// </summary>
		internal void DoSendMessage(string Destination, MCMessageInfo Info)
		{
			bool Processed = false;
			if(this.FRouter != null)
			{
				string RouteAddress;
				int i1 = Destination.IndexOf("|", 0, Destination.Length);
                RouteAddress = i1 < 0 ? "" : this.FRouter.TranslateAddress(Destination.Substring(0, i1));
				if(RouteAddress.Length > 0)
					Destination = RouteAddress + "|" + Destination;
			}

            MCBaseTransport Transport;
            int index = 0;
			for(; index < (this.FTransportList.Count); index++)
			{
                Transport = (MCBaseTransport) this.FTransportList[index];
                // AddressValid takes the destination by ref and may rewrite it before delivery.
                if (Transport.AddressValid(ref Destination, false))
                {
                    if (Transport.Active)
                    {
                        // A transport that declines delivery lets the next one try; the first that
                        // accepts ends the search.
                        if (!Transport.DeliverMessage(Destination, Info))
                            continue;
                        Processed = true;
                        break;
                    }
                    else
                    {
                        // A matching but inactive transport throws ERR_TRANSPORTDISABLED at once,
                        // even if a later transport could deliver.
                        throw new MCError((int)MCErrorCode.ERR_TRANSPORTDISABLED);
                    }
                }
			}

            if (!Processed)
            {
                // Thrown when no transport accepted the destination, including when none is
                // registered.
                throw new MCError((int)MCErrorCode.ERR_UNAVAILABLEBYPROTOCOL);
            }
        }

        /// <summary>
        /// Linear search for the first entry with this MsgID, or -1; callers hold the queue's lock.
        /// </summary>
        protected static int FindMessageInQueue(long MessageID, System.Collections.ArrayList Queue)
        {
            for (int i = 0; i <= (Queue.Count - 1); i++)
            {
                MCMessageInfo Info = (MCMessageInfo)(Queue[i]);
                if (Info.Message.MsgID == MessageID)
                {
                    return i;
                }
            }
            return -1;
        }

		/// <summary>
		/// Case-insensitive match on queue name; the first match wins, or null when none matches.
		/// </summary>
		protected MCQueue FindQueue(string QueueName)
		{
			string qName;
            int index = 0;
			for(; index < (this.FQueues.Count); index++)
			{
                qName = ((MCQueue)this.FQueues[index]).QueueName;
                if (string.Compare(qName, QueueName, true) == 0)
				{
                    return (MCQueue)this.FQueues[index];
				}
			}

            return null;
		}

		/// <summary>
		/// Index of the first imsWaiting entry, or -1; callers hold the IncomingQueue lock.
		/// </summary>
		protected int HasPendingMessages(System.Collections.ArrayList Queue)
		{
			for(int i = 0; i <= (Queue.Count - 1); i++)
			{
				MCMessageInfo Info = (MCMessageInfo)(Queue[i]);
				if(Info.State == MCMessageState.imsWaiting)
				{
					return i;
				}
			}
			return -1;
		}

		/// <summary>
		/// Removing a queue that is not registered does nothing.
		/// </summary>
		protected internal void RemoveQueue(MCQueue AQueue)
		{
			int index;
			Monitor.Enter(this.FQueues.SyncRoot);
			try
			{
                index = this.FQueues.IndexOf(AQueue);
                if (index != -1)
				{
					this.FQueues.RemoveAt(index);
				}
			}
			finally
			{
				Monitor.Exit(this.FQueues.SyncRoot);
			}
		}

		protected internal void RemoveTransport(MCBaseTransport ATransport)
		{
			int index;
			Monitor.Enter(this.FTransportList.SyncRoot);
			try
			{
				index = this.FTransportList.IndexOf(ATransport);
				if(index != -1)
				{
					this.FTransportList.RemoveAt(index);
				}
			}
			finally
			{
				Monitor.Exit(this.FTransportList.SyncRoot);
			}
		}

		/// <summary>
		/// Static counters shared by all messengers; the first call returns 1, and values above
		/// int.MaxValue come back as large uints after the cast.
		/// </summary>
		protected internal static uint GetMsgID()
		{
			return (uint)Interlocked.Increment(ref MsgIDSeed);
		}

		protected internal static uint GetOrigID()
		{
			return (uint)Interlocked.Increment(ref OrigIDSeed);
		}

		protected internal void SetRouter(MCBaseRouter Router)
		{
			lock(this)
			{
				this.FRouter = Router;
			}
		}

		/// <summary>
		/// With no handler every message passes; otherwise all handlers see the same args and the
		/// final e.Handled is the answer.
		/// </summary>
		protected internal bool ValidateCredentials(MCMessageInfo Info)
		{
			if(this.FOnValidateCredentials != null)
			{
				MCValidateCredentialsEventArgs e = new MCValidateCredentialsEventArgs(Info.Message, Info.Credentials);
				this.FOnValidateCredentials(this, e);
				return e.Handled;
			}
			else
			{
				return true;
			}
		}

		/// <summary>
		/// Drops parked forwarded messages whose Timeout ms have passed since StartTime; a Timeout
		/// of 0 never expires.
		/// </summary>
		protected internal void CleanupForwardQueue()
		{
			int i;
			MCMessageInfo Info;
            int TickCount;
            long LastTickCount;
			bool Expired;
			lock(this)
			lock(this.ForwardQueue.SyncRoot)
			{
				i = 0;
				TickCount = Environment.TickCount;
				while(i < (this.ForwardQueue.Count))
				{
					Info = ((MCMessageInfo)(this.ForwardQueue[i]));
					if(Info.Timeout == 0)
					{
						i += 1;
						continue;
					}

					LastTickCount = Info.StartTime;
					// After the counter wraps below the start value, elapsed is UInt32.MaxValue
					// minus start plus now: start 4294967000 and now 500 give 795.
					if(TickCount < LastTickCount)
						Expired = (UInt32.MaxValue - LastTickCount + TickCount) >= Info.Timeout;
					else
						Expired = (TickCount - LastTickCount) >= Info.Timeout;

					if(Expired)
					{
						// The index is not advanced after removal because the next entry shifts
						// into place.
						this.ForwardQueue.Remove(Info);
					}
					else
					{
						i += 1;
					}
				}
			}

		}

		/// <summary>
		/// Runs at most once per FCleanupInterval ms; with FLastCleanup at 0 the first pass runs
		/// once TickCount reaches the interval. Transport cleanup comes before the forward queue.
		/// </summary>
		public void CleanupQueues()
		{
			int TickCount = Environment.TickCount;
			bool PerformCleanup;
			if(TickCount < this.FLastCleanup)
				PerformCleanup = (0xffffffffU - this.FLastCleanup + TickCount) >= this.FCleanupInterval;
			else
				PerformCleanup = (TickCount - this.FLastCleanup) >= this.FCleanupInterval;

			if(PerformCleanup)
			{
				this.FLastCleanup = TickCount;
				for(int i = 0; i < (this.FTransportList.Count); i++)
				{
					((MCBaseTransport)(this.FTransportList[i])).CleanupMessages();
				}
				this.CleanupForwardQueue();
			}
		}

        /// <summary>
        /// Asks each transport in order to cancel the id; the first success returns true.
        /// </summary>
        public bool CancelMessage(long MsgID)
        {
            int i = 0;
            for(; i < this.FTransportList.Count; i++)
            {
                if(((MCBaseTransport)(this.FTransportList[i])).CancelMessageByID(MsgID, true))
                {
                    return true;
                }
            }
            return false;
        }

		/// <summary>
		/// Like CancelMessage, but with CancelComplete an already finished send is also removed
		/// from CompleteQueue so its callback never fires.
		/// </summary>
		public bool CancelMessageEx(long MsgID, bool CancelComplete)
		{
			int i = 0;
			for(; i < (this.FTransportList.Count); i++)
			{
				if(((MCBaseTransport)(this.FTransportList[i])).CancelMessageByID(MsgID, true))
				{
                    return true;
				}
			}

			if(CancelComplete)
			{
				Monitor.Enter(this.CompleteQueue.SyncRoot);
				try
				{
					i = 0;
					for(; i < (this.CompleteQueue.Count); i++)
					{
						MCMessageInfo Info = (MCMessageInfo)(this.CompleteQueue[i]);
						if(Info.Message.MsgID == MsgID)
						{
							this.CompleteQueue.RemoveAt(i);
							return true;
						}
					}
				}
				finally
				{
					Monitor.Exit(this.CompleteQueue.SyncRoot);
				}
				
				return false;
			}
			else
			{
				return false;
			}
		}

		// Variables
		protected static int CheckSum = 250;
		/// <summary>
		/// Mask XORed with the computed CRC in SetLicenseKey.
		/// </summary>
		private static uint NETKeyMask = 5522766;
		/// <summary>
		/// Counter for CreateUniqueID, changed only through Interlocked.
		/// </summary>
		protected static int FUniqueID = 0;
		/// <summary>
		/// Seed behind GetMsgID.
		/// </summary>
		private static int MsgIDSeed = 0;
		/// <summary>
		/// Seed behind GetOrigID; each send gets a fresh OrigID from it.
		/// </summary>
		private static int OrigIDSeed = 0;
	}
}
