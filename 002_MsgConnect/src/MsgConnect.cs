/*
 * Moves MCMessageInfo objects between a messenger and their destinations, either inside the
 * process or through queued transports. The abstract base keeps the shared settings and the
 * optional compressor, sealer and encryptor. PrepareDataBlock applies them in the order compress,
 * seal, encrypt, and UnprepareDataBlock undoes them in reverse. Changing any of these links, or
 * the messenger, deactivates the transport under FLinkCriticalSection and then restores the
 * previous Active state. MCDirectTransport finds active instances in a static registry and holds
 * each send message until the receiver's MessageProcessed routes the reply back, while
 * MCSimpleTransport queues replies and leaves the sending to subclass hooks. Failed, cancelled,
 * expired or answered messages go to the messenger's CompleteQueue, and CompleteEvent and the
 * message's ReplyFlag are signalled.
 */
using System;
using System.ComponentModel;
using System.Collections;
using System.Drawing;
using System.Threading;
using Microsoft.Win32;


namespace MsgConnect{
	// --------------------  MCBaseTransport  --------------------

	public abstract class MCBaseTransport : Component, ISupportInitialize {
		public int ThreadID;
		/// <summary>
		/// Captures the thread that constructed the transport.
		/// </summary>
		public Thread ThreadID_net;
		/// <summary>
		/// Fallback name for TransportName, address prefix checks and message source strings when
		/// FName is empty; a subclass sets it in its constructor, e.g. "LOCAL".
		/// </summary>
		protected string DefaultTransportName;
		protected string FName = "";
		protected bool FActive = false;
		protected MCBaseCompression FCompressor; // can be null
		protected MCBaseEncryption FEncryptor; // can be null
		/// <summary>
		/// Upper limit on message data size; it starts at Int32.MaxValue.
		/// </summary>
		protected int FMaxMsgSize;
		protected int FMaxTimeout; // default extra timeout to use with SendMessage if none set
		/// <summary>
		/// Starts at -1; the MsgTimeout setter accepts only -1 or non-negative values.
		/// </summary>
		protected int FMsgTimeout;
		protected MCMessenger FMessenger; // can be null
		protected MCBaseSealing FSealer; // can be null
		/// <summary>
		/// Lock statements use this object only as a Monitor target, not as an OS mutex; it
		/// serialises link changes and the Prepare/Unprepare transformation passes.
		/// </summary>
		protected Mutex FLinkCriticalSection;
		/// <summary>
		/// When true, MCSimpleTransport queues incoming messages and replies in arrival order
		/// within their send/post group instead of by Priority.
		/// </summary>
		protected bool FIgnoreIncomingPriorities;

      	public abstract int GetOutgoingMessagesCount();

      	public void EndInit() {
		}

		public void BeginInit() {
		}

		/// <summary>
		/// Defaults: both timeouts -1, size limit Int32.MaxValue, inactive.
		/// </summary>
		public MCBaseTransport() {
			FMaxTimeout = -1;
			FMaxMsgSize = Int32.MaxValue;
			FMsgTimeout = -1;
			ThreadID_net = Thread.CurrentThread;
			FLinkCriticalSection = new Mutex();
			FActive = false;
		}

		public MCBaseTransport(System.ComponentModel.IContainer container) : this() {
			container.Add(this);
		}

		/// <summary>
		/// Deactivating first lets DoSetActive tear down pending work before the links go; clearing
		/// Messenger also calls RemoveTransport on the old messenger.
		/// </summary>
		~MCBaseTransport() {
			Active = false;
			lock (FLinkCriticalSection) {
				Messenger = null;
				Compressor = null;
				Encryptor = null;
			}
		}

		/// <summary>
		/// Keeps send-type messages ahead of posted ones and, within each group, higher Priority
		/// first with arrival order among equals. It scans back from the tail and inserts just
		/// after the first entry that must stay in front; with IgnoreMode any entry of the same
		/// group qualifies. Example: [Send 5, Post 3, Post 1] plus Post 2 passes Post 1, stops at
		/// Post 3 and gives [Send 5, Post 3, Post 2, Post 1].
		/// </summary>
		protected internal static void InsertInfoIntoQueueWithPriorities(ArrayList Queue, MCMessageInfo Info, bool IgnoreMode) {
			int i = Queue.Count;
			// invariant: every info before position i has priority more or equal to this
			for (int j = i - 1; j >= -1; j--) {
				// Reaching -1 means nothing precedes the new item, which also covers an empty
				// queue.
				if (j == -1) {
				// insert into position zero
					Queue.Insert(0, Info);
				} else {
					MCMessageInfo Msg = (MCMessageInfo)Queue[j];
					// A posted entry never stops a send message, so a new Send 1 in the example
					// walks past both posts and lands right after Send 5.
					if ((Msg.IsSendMsg && !Info.IsSendMsg) || (Msg.IsSendMsg == Info.IsSendMsg && (IgnoreMode || Msg.Message.Priority >= Info.Message.Priority))) {
						Queue.Insert(j+1, Info);
						return;
					}
				}
			}
		}

		// INTERFACE SECTION

		[DescriptionAttribute("Transport name.")]
		public string TransportName {
			get {
				if (FName != "")
					return FName;
				 else
					return DefaultTransportName;
			}
			set {
				FName = value;
			}
		}


		[DescriptionAttribute("Specifies whether the transport is active and can be used to deliver messages.")]
		public bool Active {
			get {
				return FActive;
			}
			// Outside the designer the flag is set before DoSetActive so the override sees the
			// requested state, then replaced by its result, so a failed activation leaves Active
			// false; assigning the current value does nothing.
			set {
				if (!this.DesignMode) {
					if (FActive != value) {
						FActive = value;
						FActive = DoSetActive();
					}
				}
				else {
					FActive = value;
				}
			}
		}


		[DescriptionAttribute("Specifies whether Priority flag of incoming messages is ignored.")]
		public bool IgnoreIncomingPriorities {
			get {
				return FIgnoreIncomingPriorities;
			}
			set {
				FIgnoreIncomingPriorities = value;
			}
		}


		[CategoryAttribute("Transformations")]
		public MCBaseCompression Compressor {
			get {
				return FCompressor;
			}
			// Encryptor, Sealer and Messenger use the same pattern: under FLinkCriticalSection the
			// transport is deactivated, the link swapped and the old Active value restored, so no
			// transformation runs on a half-changed setup.
			set {
				if (FCompressor != value) {
					bool Save;
					lock (FLinkCriticalSection) {
						Save = Active;
						Active = false;
						FCompressor = value;
						Active = Save;
					}
				}
			}
		}


		[CategoryAttribute("Transformations")]
		public MCBaseEncryption Encryptor {
			get {
				return FEncryptor;
			}
			set {
				if (FEncryptor != value) {
					bool Save;
					lock (FLinkCriticalSection) {
						Save = Active;
						Active = false;
						FEncryptor = value;
						Active = Save;
					}
				}
			}
		}


		[DescriptionAttribute("Use this property to specify how much data can be sent in a single message. If the message is larger, than the specified limit, it is declined.")]
		public int MaxMsgSize {
		// size of the biggest allowed message
			get {
				return FMaxMsgSize;
			}
			set {
				FMaxMsgSize = value;
			}
		}


		[DescriptionAttribute("MaxTimeout specifies a timeout for SendMessage method (so that SendMessage is not blocked forever if the destination is unreachable).")]
		public int MaxTimeout {
			get {
				return FMaxTimeout;
			}
			// Values below -1 are ignored without error and the old timeout stays.
			set {
				// it can be 0 (non-blocking), some number, or -1 (waits for answer forever)
				if (value >= 0 || value == -1) {
					if (FMaxTimeout != value) {
						FMaxTimeout = value;
					}
				}
			}
		}


		protected internal int MsgTimeout {
		// time this message will stay in the transport queue (if not 0 or -1)
			get {
				return FMsgTimeout;
			}
			set {
				// Same accepted range as MaxTimeout; other values are ignored.
				if (value >= 0 || value == -1) {
					if (FMsgTimeout != value) {
						FMsgTimeout = value;
					}
				}
			}
		}


		public MCMessenger Messenger {
			get {
				return FMessenger;
			}
			// Detaches from the old messenger with RemoveTransport before attaching to the new one
			// with AddTransport, all while inactive; assigning null only detaches.
			set {
				if (FMessenger != value) {
					bool Save;
					bool Okay;
					lock (FLinkCriticalSection) {
						Save = Active;
						Active = false;
						Okay = (FMessenger != null);
						if (Okay) {
							FMessenger.RemoveTransport(this);
						}
						FMessenger = value;
						if (FMessenger != null) {
							FMessenger.AddTransport(this);
						}
						Active = Save;
					}
				}
			}
		}


		[CategoryAttribute("Transformations")]
		public MCBaseSealing Sealer {
			get {
				return FSealer;
			}
			set {
				if (FSealer != value) {
					bool Save;
					lock (FLinkCriticalSection) {
						Save = Active;
						Active = false;
						FSealer = value;
						Active = Save;
					}
				}
			}
		}

		/// <summary>
		/// Example: FName empty, default "LOCAL" and SMessenger "123" give "LOCAL:123".
		/// </summary>
		public virtual string GetMessageSource(ref MCMessageInfo Info) {
		// returns message source in Info as human readable string
			if (FName == "") {
				return DefaultTransportName + ":" + Info.SMessenger;
			}
			else {
				return FName + ":" + Info.SMessenger;
			}
		}
		

		// INTERNAL SECTION

		protected internal bool AddressValid(ref string Address) {
			// Shortcut that also strips the prefix on a match.
			return AddressValid(ref Address, true);
		}


		/// <summary>
		/// Case-insensitive match of the "Name:" prefix. Example: name LOCAL and "local:77|Main"
		/// return true and, with ChangeAddress, leave "77|Main". An address shorter than the prefix
		/// makes Substring throw, and the catch turns that into false, as it does for a null
		/// address.
		/// </summary>
		protected internal bool AddressValid(ref string Address, bool ChangeAddress) {
		// checks prefix and if ChangeAddress removes it from Address
			bool Result;
			string Name;
			if (TransportName == "") {
				Name = DefaultTransportName;
			} else {
				Name = TransportName;
			}
			try {
				Result = Address.Substring(0, Name.Length + 1).ToUpper() == (Name.ToUpper() + ":");
				if (Result) {
					if (ChangeAddress) Address = Address.Remove(0, Name.Length + 1);
					}
				return Result;
			} catch {
				return false;
			}
		}

		protected internal virtual void CleanupMessages() {  // clean up all expired messages
		}
		
		protected internal virtual void CancelMessage(MCMessageInfo Info) {
		}

		/// <summary>
		/// The base cannot deliver; overrides return true when they accept the address.
		/// </summary>
		protected internal virtual bool DeliverMessage(string DestAddress, MCMessageInfo Info) {
			return false;
		}

		/// <summary>
		/// The base keeps any requested state; overrides set up or tear down resources and return
		/// the state actually reached.
		/// </summary>
		protected virtual bool DoSetActive() {
			return FActive;
		}

		protected virtual void Loaded() {
		}

		protected internal virtual void MessageProcessed(MCMessageInfo Info) {
		}


		/// <summary>
		/// Each step feeds its output to the next. Each ID is a request on entry and a report on
		/// exit: it is reset to 0 when the matching component is missing, has another GetID, or
		/// reports IsChanged false, so the receiver knows which steps to undo. Example: CompressID
		/// 2 with no Compressor becomes 0, while sealing and encryption still run on the raw data.
		/// </summary>
		protected internal void PrepareDataBlock(string Remote, byte[] Data, int DataSize, out byte[] OutputData, out int OutputSize,
 												 ref int EncryptID, ref int CompressID, ref int SealID) {
		bool IsChanged;
		lock (FLinkCriticalSection) {
			OutputData = Data;
			OutputSize = DataSize;

			// Compression needs a positive ID, whereas sealing and encryption accept any non-zero
			// ID.
			if (CompressID > 0) {  // see if can compress...
				if (Compressor != null && Compressor.GetID() == CompressID) {

					IsChanged = true;
					Compressor.Compress(Remote, Data, DataSize, out OutputData, out OutputSize, out IsChanged);
					if (IsChanged)
					{
						Data = OutputData;
						DataSize = OutputSize;
					} else {
						CompressID = 0;
					}

				} else {
					CompressID = 0;
				}
			} else {
				CompressID = 0;
			}

			if (SealID != 0) {  // see if can seal...
				if (Sealer != null && Sealer.GetID() == SealID) {

					IsChanged = true;
					Sealer.Seal(Remote, Data, DataSize, out OutputData, out OutputSize, out IsChanged);
					if (IsChanged)
					{
						Data = OutputData;
						DataSize = OutputSize;
					} else {
						SealID = 0;
					}

				} else {
					SealID = 0;
				}
			} else {
				SealID = 0;
			}

			if (EncryptID != 0) {  // see if can encrypt...
				if (Encryptor != null && Encryptor.GetID() == EncryptID) {

					IsChanged = true;
					// Encryption is the last step, so its output goes straight to OutputData
					// without updating Data.
					Encryptor.Encrypt(Remote, Data, DataSize, out OutputData, out OutputSize, out IsChanged);
					if (!IsChanged)
					{
						EncryptID = 0;
					}
				
				} else {
					EncryptID = 0;
				}
			} else {
				EncryptID = 0;
			}
		}
		}


		/// <summary>
		/// Each stage runs only when the one before it succeeded or was not used (ID 0). The result
		/// is true only when all three stages end that way; otherwise OutputData holds whatever the
		/// last attempted stage produced.
		/// </summary>
		protected internal bool UnprepareDataBlock(string Remote, byte[] Data, int DataSize, ref byte[] OutputData, ref int OutputSize,
												   int EncryptID, int CompressID, int SealID) {
		bool Result, Done, Original, Unsealed;
		bool IsChanged;
		lock (FLinkCriticalSection) {
			OutputData = Data;
			OutputSize = DataSize;

			Result = false;
			Done = false;
			Original = false;
			Unsealed = false;

			// A non-zero EncryptID with no matching Encryptor, or a decrypt that reports no
			// change, leaves Original false and skips the later stages.
			if (EncryptID != 0) {  // see if reverse decryption possible...
				if (Encryptor != null && Encryptor.GetID() == EncryptID) {

					IsChanged = true;
					Encryptor.Decrypt(Remote, Data, DataSize, out OutputData, out OutputSize, EncryptID, out IsChanged);
					if (IsChanged)
					{
						Data = OutputData;
						DataSize = OutputSize;
						Original = true;
					}

				} else {
					Original = false;
				}
			} else if (EncryptID == 0) {
				Original = true;  // no encryption algorithm was used for this data anyway
			}

			if (Original) {  // save time if no need for decoding
				if (SealID != 0) {  // see if can unseal...
					if (Sealer != null && Sealer.GetID() == SealID) {

						IsChanged = true;
						Sealer.UnSeal(Remote, Data, DataSize, out OutputData, out OutputSize, SealID, out IsChanged);
						if (IsChanged)
						{
							Data = OutputData;
							DataSize = OutputSize;
							Unsealed = true;
						}

					} 
				} else if (SealID == 0) {
					Unsealed = true;  // no sealing algorithm was used for this data anyway
				}
			}

			if (Unsealed) {  // save time if no need for decoding
				// A negative CompressID matches neither branch, so Done stays false.
				if (CompressID > 0) {  // see if can decompress...
					if (Compressor != null && Compressor.GetID() == CompressID) {

						IsChanged = true;
						Compressor.Decompress(Remote, Data, DataSize, out OutputData, out OutputSize, CompressID, out IsChanged);
						if (IsChanged)
						{
							Done = true;
						}

					} 
				} else if (CompressID == 0) {
					Done = true;  // no compression algorithm was used for this data anyway
				}
			}

			Result = Done;

		}
		return Result;
		}


		/// <summary>
		/// RouteTo is cleared before re-sending so the messenger treats the message as an ordinary
		/// send. The new address joins the saved route and the destination queue, e.g. "LOCAL:77"
		/// and "Main" give "LOCAL:77|Main". Without a messenger nothing happens.
		/// </summary>
		internal virtual void RouteMessage(MCMessageInfo Info) {
			string RouteAddress;
			lock (FLinkCriticalSection) {
				if (FMessenger != null) {
					RouteAddress = Info.RouteTo;  // save route address
					Info.RouteTo = "";  // remove it
					FMessenger.DoSendMessage(RouteAddress + "|" + Info.DQueue, Info);
				}
			}
		}


		internal string RealTransportName() {
			if (FName.Length > 0) {
				return FName;
			} else {
				return DefaultTransportName;
			}
		}


		/// <summary>
		/// The base holds no queue; overrides search their outgoing queue.
		/// </summary>
		internal virtual MCMessageInfo GetMessageByID(long MsgID) {
		// finds message in transport queue with this ID
		// if not found, returns null
			return null;
		}


		/// <summary>
		/// Finds a pending message by ID, removes it through CancelMessage and marks it failed with
		/// ErrorCode. Unless Discard is set, it hands the message to CompleteQueue and wakes
		/// CompleteEvent and any waiter on ReplyFlag. Returns false when the ID is not pending.
		/// </summary>
		internal bool CancelMessageByID(long MsgID, int ErrorCode, Boolean Discard)  {
		Boolean Result;
		MCMessageInfo Msg;
			Result = false;
			lock (this) {
				Msg = GetMessageByID(MsgID);
				if (Msg != null)  {
					CancelMessage(Msg);
					Msg.State = MCMessageState.imsFailed;
					Msg.MCError = ErrorCode;
					Result = true;
					if (!Discard) {
						if (FMessenger != null) {
							lock(FMessenger) {
								lock (FMessenger.CompleteQueue.SyncRoot) {
									FMessenger.CompleteQueue.Add(Msg);
								}
								FMessenger.CompleteEvent.Set();
								if (Msg.ReplyFlag != null) {
									Msg.ReplyFlag.Set();
								}
							}
						}
					}
				}
			}
			return Result;
		}


		/// <summary>
		/// Uses the given code and always completes the message.
		/// </summary>
		internal bool CancelMessageByID(long MsgID, int ErrorCode)
		{
			return CancelMessageByID(MsgID, ErrorCode, false);
		}


		internal bool CancelMessageByID(long MsgID, Boolean Discard)  {
		// convenient function to call from MCMessager
			return CancelMessageByID(MsgID, MCError.Cancelled, Discard);
		}


		internal bool CancelMessageByID(long MsgID)  {
		// convenient function to call from MCMessager
			return CancelMessageByID(MsgID, MCError.Cancelled, false);
		}
	}


	// --------------------  MCDirectTransport  --------------------

	[System.Drawing.ToolboxBitmapAttribute(typeof(MCDirectTransport))]
	public class MCDirectTransport : MCBaseTransport {
		// this is a special type of transport to be used to send in the same process

		private static ArrayList DirectTransports = new ArrayList();

		/// <summary>
		/// Process-wide id of this instance, the unsigned decimal form of CreateUniqueID; another
		/// direct transport addresses it as "LOCAL:&lt;id&gt;|queue".
		/// </summary>
		private string FTransportID;
		/// <summary>
		/// Holds send-type infos awaiting a reply; posted messages are never stored here.
		/// </summary>
		protected internal ArrayList OutgoingQueue; // list of message info pointers

		public MCDirectTransport() {
			DefaultTransportName = "LOCAL";
			FTransportID = ((uint)MCMessenger.CreateUniqueID()).ToString();
			OutgoingQueue = new ArrayList();
		}

		public MCDirectTransport(System.ComponentModel.IContainer container) : this() {
			container.Add(this);
		}

		~MCDirectTransport() {
			OutgoingQueue = null;
		}


		public string TransportID {
			get {
				return FTransportID;
			}
		}


		/// <summary>
		/// Case-insensitive linear search of the static registry, which holds only active
		/// instances; returns null when no id matches.
		/// </summary>
		protected internal static MCDirectTransport FindTransportByID(string ID) {
			MCDirectTransport Result;
			string ID_low;
			int i;
			lock (DirectTransports.SyncRoot) {
				Result = null;
				ID_low = ID.ToLower();
				for (i=0; i<DirectTransports.Count; i++) {
					if (((MCDirectTransport)DirectTransports[i]).TransportID.ToLower().Equals(ID_low)) {
						Result = (MCDirectTransport)DirectTransports[i];
						break;
					}
				}
			}
			return Result;
		}


		public override int GetOutgoingMessagesCount()
		{
			return OutgoingQueue.Count;
		}


		protected internal override void CancelMessage(MCMessageInfo Info) {
			lock (this) {
				lock (OutgoingQueue.SyncRoot) {
					OutgoingQueue.Remove(Info);
				}
			}
		}

 	
		/// <summary>
		/// Accepts "LOCAL:&lt;id&gt;|queue" for another direct transport or "LOCAL:queue" for this
		/// one. The message is copied into a new info with SMessenger set to this transport's id,
		/// so the reply can find its way back. A send keeps the original in OutgoingQueue until
		/// ReplyReceived matches it by OrigID; a post is handed over and forgotten. Returns false
		/// for an empty or foreign address.
		/// </summary>
		protected internal override bool DeliverMessage(string DestAddress, MCMessageInfo Info) {
			int i;
			MCMessageInfo NewMsg;
			if (DestAddress.Length > 0 && AddressValid(ref DestAddress))
				{
				Info.State = MCMessageState.imsWaiting;
				MCDirectTransport ToTransport;
				ToTransport = null;
				string DestMessenger = (string)TransportID.Clone();

				// Example: "77|Main" gives i = 2, DestMessenger "77" and DQueue "Main"; without
				// '|' i is -1 and the whole string becomes DQueue.
				i = DestAddress.IndexOf('|', 0, DestAddress.Length);

				if (i >= 0) {
				// fill remote messenger and queue parameters
					DestMessenger = DestAddress.Substring(0, i);
					ToTransport = FindTransportByID(DestMessenger);
					// An id with no active direct transport raises MCError with BadDestinationName
					// instead of returning false.
					if (ToTransport == null) {
						throw new MCError(MCError.BadDestinationName);
					}
				} else {
					ToTransport = this;
				}

				// creates new MsgInfo
				long ID = Info.Message.MsgID;
				// MsgID is saved before the copy and written back into Info.Message afterwards, so
				// the original keeps the ID that GetMessageByID searches for.
				NewMsg = new MCMessageInfo(ref Info.Message);
				Info.Message.MsgID = ID;  // copying down 64-bit ID for new info

				Info.Transport = this;
				NewMsg.OrigID = Info.OrigID;
				NewMsg.DMessenger = DestMessenger;
				NewMsg.DQueue = DestAddress.Substring(i + 1, DestAddress.Length - (i + 1));
				NewMsg.SMessenger = TransportID;
				NewMsg.IsSendMsg = Info.IsSendMsg;
				NewMsg.Credentials = (MCMessageCredentials) Info.Credentials.Clone();

				if (Info.IsSendMsg) {
					// The info is queued before the receiver gets its copy, under the lock that
					// ReplyReceived also takes, so even an immediate reply finds it.
					lock (this) {
						OutgoingQueue.Add(Info); // save time by not serializing and deserializing at both ends !
						ToTransport.MessageReceived(NewMsg);
					}

				} else {
					Info = null;
					ToTransport.MessageReceived(NewMsg);
				}
				return true;
			}
			else {
				return false;
			}
		}


		/// <summary>
		/// Runs on the receiving transport, which needs a Messenger; it queues the copy on that
		/// messenger and always honours priorities here, whatever IgnoreIncomingPriorities says.
		/// </summary>
		protected internal void MessageReceived(MCMessageInfo Info) {
			Info.State = MCMessageState.imsWaiting;
			Info.Transport = this;
			lock (Messenger.IncomingQueue.SyncRoot) {
				InsertInfoIntoQueueWithPriorities(Messenger.IncomingQueue, Info, false);
				Messenger.IncomingEvent.Set();
			}
		}


		/// <summary>
		/// The info goes to CompleteQueue, and CompleteEvent and the per-message ReplyFlag are
		/// signalled.
		/// </summary>
		protected internal void DoMessageProcessed(MCMessageInfo Info) {
			lock (Messenger) {
				lock (Messenger.CompleteQueue.SyncRoot) {
					Messenger.CompleteQueue.Add(Info);
					Messenger.CompleteEvent.Set();
					if (Info.ReplyFlag != null) {
						Info.ReplyFlag.Set();
					}
				}
			}
		}


		//override
		protected internal override void MessageProcessed(MCMessageInfo Info) {
			// SMessenger holds the sender's id set by DeliverMessage; if that transport has been
			// deactivated since, the reply is dropped.
			MCDirectTransport DestTransport = FindTransportByID(Info.SMessenger);
			if (DestTransport != null) {
				// route this message to the sender
				DestTransport.ReplyReceived(Info);
				Info = null;
			}
		}


		/// <summary>
		/// Matches by OrigID rather than MsgID because the receiver worked on a copy. The reply's
		/// message is cloned into the waiting original and the reply's data detached, then error
		/// and state are copied and the original completed. An unmatched reply, such as one for an
		/// expired or cancelled send, is ignored.
		/// </summary>
		protected internal void ReplyReceived(MCMessageInfo Info) {
			MCMessageInfo MsgInfo;
			int i;

			MsgInfo = null;
			lock (this) {
				for (i = 0; i < OutgoingQueue.Count; i++) {
					if (((MCMessageInfo)OutgoingQueue[i]).OrigID == Info.OrigID) {
						MsgInfo = (MCMessageInfo)OutgoingQueue[i];
						OutgoingQueue.RemoveAt(i);
						break;
					}
				}
			}
			if (MsgInfo != null) {
				MsgInfo.Message = (MCMessage) Info.Message.Clone();  // copy original message back
				Info.Message.DataSize = 0;
				Info.Message.Data = null;
				MsgInfo.MCError = Info.MCError;
				MsgInfo.State = Info.State;   // new state
				DoMessageProcessed(MsgInfo);
			}
		}


		//override
		internal override MCMessageInfo GetMessageByID(long MsgID)  {
			// Linear search by MsgID; null if not pending.
			int i;
			MCMessageInfo Msg;
			MCMessageInfo Result;

			Result = null;
			lock (this) {
				for (i = 0; i < OutgoingQueue.Count; i++) {
					Msg = (MCMessageInfo)OutgoingQueue[i];
					if (Msg.Message.MsgID == MsgID) {
						Result = Msg;
						break;
					}
				}
			}
			return Result;
		}


		//override
		protected internal override void CleanupMessages() {  // clean up all expired messages
			// Removes every outgoing message whose Timeout has elapsed since StartTime and
			// completes it as expired; Timeout 0 means it never expires.
			int i;
			MCMessageInfo Msg;
			int Time;
			bool Expired;

			lock (this) {

				i = 0;
				Time = System.Environment.TickCount;
				// i advances only when the entry stays, because CancelMessage removes an expired
				// entry and the next one shifts into position i.
				while (i < OutgoingQueue.Count) {
					Msg = (MCMessageInfo)OutgoingQueue[i];
					if (Msg.Timeout != 0) {

						// TickCount wraps, so when the current tick is below StartTime the elapsed
						// time is the distance from StartTime up to uint.MaxValue plus the current
						// tick.
						if (Time < Msg.StartTime) {
							Expired = ((uint.MaxValue - Msg.StartTime) + Time) >= Msg.Timeout;
						}
						else {
							// Example: Time 5000, StartTime 2000 and Timeout 3000 give 3000 ≥
							// 3000, so the message expires.
							Expired = ((long)Time - (long)Msg.StartTime) >= Msg.Timeout;
						}

						if (Expired) {
							CancelMessage(Msg);
							Msg.State = MCMessageState.imsExpired;

							if (FMessenger != null) {
								lock (FMessenger) {
									lock (FMessenger.CompleteQueue.SyncRoot) {
										FMessenger.CompleteQueue.Add(Msg);
									}
									FMessenger.CompleteEvent.Set();
									if (Msg.ReplyFlag != null) {
										Msg.ReplyFlag.Set();
									}
								}
							}
						}
						else {
							i = i + 1;
						}

					}
					else {
						i = i + 1;
					}
				}
			}
		}


		/// <summary>
		/// Activation registers this instance so FindTransportByID can reach it. Deactivation
		/// unregisters it and fails every queued send with Shutdown; each CancelMessageByID call
		/// removes the head entry, which is what ends the loop.
		/// </summary>
		protected override bool DoSetActive() {
			if (FActive) {
				lock (DirectTransports.SyncRoot) {
					DirectTransports.Add(this);
				}
			}
			else {
				lock (DirectTransports.SyncRoot) {
					DirectTransports.Remove(this);
				}
				if (OutgoingQueue != null) {
					lock (OutgoingQueue.SyncRoot) {
						while (OutgoingQueue.Count > 0) {
							CancelMessageByID(((MCMessageInfo)OutgoingQueue[0]).Message.MsgID,
								MCError.Shutdown);
						}
					}
				}
			}
			return FActive;
		}
	}



	// --------------------  MCSimpleTransport  --------------------

	public class MCSimpleTransport : MCBaseTransport {
		// this is a base for transports with input/output queues
		// these queues contain list of MsgInfo pointers

		protected internal Semaphore OutgoingCount;
		/// <summary>
		/// Filled with replies by MessageProcessed in priority order; GetMessageByID and
		/// CleanupMessages scan it.
		/// </summary>
		protected internal ArrayList OutgoingQueue;  // list of message info pointers

		public MCSimpleTransport() {
			OutgoingQueue = new ArrayList();
			SecurityAttributes L=null;
			// The semaphore starts at 0 with upper bound Int32.MaxValue, a null SecurityAttributes
			// and an empty name.
			OutgoingCount = new Semaphore(ref L, 0, Int32.MaxValue, "");
		}

		~MCSimpleTransport() {
			// so that we do not bother later on...
			OutgoingCount.Close();
			OutgoingQueue = null;
		}


		public override int GetOutgoingMessagesCount()
		{
			return OutgoingQueue.Count;
		}


		protected internal virtual void CancelMessageInSender(MCMessageInfo Info)
   		// tell other side to stop delivering and/or forget about this message
		{
		}


		/// <summary>
		/// The sender side is told through CancelMessageInSender before the info leaves the queue,
		/// both under the queue locks.
		/// </summary>
		protected internal override void CancelMessage(MCMessageInfo Info) {
			lock (this) {
				lock (OutgoingQueue.SyncRoot) {
					CancelMessageInSender(Info);
					OutgoingQueue.Remove(Info);
				}
			}
		}


		/// <summary>
		/// The base never reports a cancellation.
		/// </summary>
		protected internal virtual bool WasCancelled(MCMessageInfo Info)
		// tells if an attempt to form a connection was cancelled before it took place (probably by timeout)
		{
			return false;
		}


		/// <summary>
		/// State is checked again after taking the lock because the message may have been cancelled
		/// or expired meanwhile. Only a send message that is still dispatching and not cancelled is
		/// completed as failed; anything else is dropped.
		/// </summary>
		protected internal virtual void DeliveryFailed(MCMessageInfo Info)
		{
			lock (this) {	// validate everything after lock, since the message can be cancelled
			               // while we are waiting
				if (FMessenger != null && Info.State == MCMessageState.imsDispatching && Info.IsSendMsg && !WasCancelled(Info)) {
					lock(FMessenger) {
					// delivery failed but processing not started
						lock (FMessenger.CompleteQueue.SyncRoot) {
							Info.State = MCMessageState.imsFailed;
							FMessenger.CompleteQueue.Add(Info);
							FMessenger.CompleteEvent.Set();
							if (Info.ReplyFlag != null) {
								Info.ReplyFlag.Set();
							}
						}
					}
				}
				else {
					Info = null;
				}
			}
		}


		protected internal virtual void SetInfoSMessenger(MCMessageInfo Info) {
		}


		protected internal virtual void KickSender() {
		}


		/// <summary>
		/// Turns a processed incoming message into a reply: the original sender becomes the
		/// destination and the subclass fills SMessenger. The reply is then queued by priority, or
		/// by arrival with IgnoreIncomingPriorities, and KickSender is called.
		/// </summary>
		protected internal override void MessageProcessed(MCMessageInfo Info) {
			// override
			Info.DMessenger = Info.SMessenger;
		 	SetInfoSMessenger(Info);
			// after this operation DSQueue is no longer valid. Need to get SQueue.

			lock (this) {
				lock (OutgoingQueue.SyncRoot) {
					InsertInfoIntoQueueWithPriorities(OutgoingQueue, Info, IgnoreIncomingPriorities);
					KickSender();
				}
			}
		}


		/// <summary>
		/// Credentials are checked first. A rejected send is bounced back as failed with
		/// WrongCredentials through MessageProcessed, and a rejected post is dropped. Accepted
		/// messages get error 0, this transport and the waiting state, and enter the messenger's
		/// IncomingQueue; without a messenger nothing is queued.
		/// </summary>
		protected internal void MessageReceived(MCMessageInfo Info) {
			lock (this) {
				if (FMessenger != null) {
					if (!FMessenger.ValidateCredentials(Info)) {
						Info.MCError = MCError.WrongCredentials;
						Info.State = MCMessageState.imsFailed;
						if (Info.IsSendMsg) {
							// bounce this message back
							Monitor.Exit(this);
							// The lock on this is released for the bounce and taken again before
							// the enclosing lock block releases it.
							MessageProcessed(Info);
							Monitor.Enter(this);
						}
						else {
							Info = null;
						}
					}
					else {
						// sending an OK to the remote, if is not sync, we can wait...
						Info.MCError = 0;
						Info.Transport = this;
						Info.State = MCMessageState.imsWaiting;
						lock(FMessenger) {
							lock (FMessenger.IncomingQueue.SyncRoot) {
								InsertInfoIntoQueueWithPriorities(FMessenger.IncomingQueue, Info, FIgnoreIncomingPriorities);
								FMessenger.IncomingEvent.Set();
							}	
						}	
					}
				}
				else {
					Info = null;
				}
			}
		}


		/// <summary>
		/// A reply from the remote side completes the waiting message; without a messenger it is
		/// dropped.
		/// </summary>
		protected internal void ReplyReceived(MCMessageInfo Info) {
			lock(this)  {
				if (FMessenger != null) {
				// place reply (now in Info 'object') in the incoming queue
					lock(FMessenger) {
						lock (FMessenger.CompleteQueue.SyncRoot) {
							FMessenger.CompleteQueue.Add(Info);
							FMessenger.CompleteEvent.Set();
							if (Info.ReplyFlag != null) {
								Info.ReplyFlag.Set();
							}
						}
					}
				}
				else {
					Info = null;
				}
			}
		}


		//override
		protected internal override void CleanupMessages() {  // clean up all expired messages
			// Same expiry rule as the direct transport; Timeout 0 means it never expires.
			int i;
			MCMessageInfo Msg;
			int Time;
			bool Expired;

			lock (this) {

				i = 0;
				Time = System.Environment.TickCount;
				// i advances only for kept entries, since CancelMessage removes expired ones from
				// the list being walked.
				while (i < OutgoingQueue.Count) {
					Msg = (MCMessageInfo)OutgoingQueue[i];
					if (Msg.Timeout != 0) {

						// When TickCount has wrapped below StartTime, elapsed time runs up to
						// uint.MaxValue and on from zero.
						if (Time < Msg.StartTime) {
							Expired = ((uint.MaxValue - Msg.StartTime) + Time) >= Msg.Timeout;
						}
						else {
							Expired = ((long)Time - (long)Msg.StartTime) >= Msg.Timeout;
						}

						if (Expired) {
							CancelMessage(Msg);
							Msg.State = MCMessageState.imsExpired;

							if (FMessenger != null) {
								lock (FMessenger) {
									lock (FMessenger.CompleteQueue.SyncRoot) {
										FMessenger.CompleteQueue.Add(Msg);
									}
									FMessenger.CompleteEvent.Set();
									if (Msg.ReplyFlag != null) {
										Msg.ReplyFlag.Set();
									}
								}
							}
						}
						else {
							i = i + 1;
						}
					}
					else {
						i = i + 1;
					}
				}
			}
		}


		//override
		internal override MCMessageInfo GetMessageByID(long MsgID)  {
			// Linear search by MsgID; null if absent.
			int i;
			MCMessageInfo Msg;
			MCMessageInfo Result;

			Result = null;
			lock (this) {
				for (i = 0; i < OutgoingQueue.Count; i++) {
					Msg = (MCMessageInfo)OutgoingQueue[i];
					if (Msg.Message.MsgID == MsgID) {
						Result = Msg;
						break;
					}
				}
			}
			return Result;
		}

	}

}
