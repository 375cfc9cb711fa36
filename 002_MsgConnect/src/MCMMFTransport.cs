using System;
using System.ComponentModel;
using System.Drawing;
using System.Threading;

namespace MsgConnect {
	/// <summary>
	/// Transports messages between processes within the same computer, using
	///  memory-mapped files. This is the fastest local transport you should
	///  consider, but it is also the most limited one.
	///The MMF object can hold messages upto 4096 bytes each, and data blocks
	/// bigger than that are transferred silently. The MMF object
	/// is exclusive to one receiver at a time and only after the receiver
	/// reads the message completely will this release the object for a new message.
	/// </summary>
	[ToolboxBitmap(typeof(MCMMFTransport))]
	public class MCMMFTransport : MCSimpleTransport
	{
		#region Private members
		protected string FMessengerName;  

		private MCMMFReceiverThread FReceiverThread;
		private MCMMFSenderThread FSenderThread;
		#endregion Private members

		#region Constructors and Destructors
		/// <summary>
		/// Initializes a new instance of the MCMMFTransport class.
		/// </summary>
		public MCMMFTransport()
		{
			this.DefaultTransportName = "MMF";
		}

		/// <summary>
		/// Destructor method for the MCMMFTransport. Deactivates the
		///transport to free any used resources.
		/// </summary>
		~MCMMFTransport()
		{
			this.Active = false;
		}
		#endregion Constructors and Dectructors


		// ----------------------------------------------------------------------



		#region Property methods
		/// <summary>
		/// The name of MMF that is used to transfer the messages
		///from other processes on the same computer.
		///Can't be empty.
		/// </summary>
		[Description("The name of MMF that is used to transfer the messagesfrom other processes on the same computer.Can't be empty.")]
		public string MessengerName
		{
			get
			{
				return FMessengerName;
			}
			set
			{
				if (FMessengerName != value)
				{
					bool _isActive = Active;			// remember if we are active
					Active = false;				// turn ourselves off
					FMessengerName = value;		// change the name
					Active = _isActive;			// restore the old state
				}
			}
		}
		#endregion Property methods


		// ----------------------------------------------------------------------


		#region Base class event overrides
		/// <summary>
		/// Kicks the sender to start sending messages
		/// </summary>
		protected internal override void KickSender()
		{
			int i;
			OutgoingCount.ReleaseSemaphore(1, out i);
		}


		/// <summary>
		/// Sets information on the machine and transport where messages will be delivered to.
		/// </summary>
		/// <param name="Info">Information about the message being sent</param>
		protected internal override void SetInfoSMessenger(MCMessageInfo Info)
		{
			Info.SMessenger = (string)this.MessengerName.Clone();
		}

		/// <summary>
		/// Checks if a message is currently being sent (always canceled here).
		/// </summary>
		/// <param name="Info">Information about the message being sent</param>
		protected internal override void CancelMessageInSender(MCMessageInfo Info)
		{
			if (this.FSenderThread != null) 
			{
				this.FSenderThread.FCancelID = Info.Message.MsgID;
			}
		}


		/// <summary>
		/// Confirms that the message was canceled.
		/// </summary>
		/// <param name="Info">Information about the message being sent</param>
		/// <returns>false if the message wasn't canceled</returns>
		protected internal override bool WasCancelled(MCMessageInfo Info)
		{
			return this.FSenderThread != null && Info.Message.MsgID == this.FSenderThread.FCancelID;
		}

		#endregion Base class event overrides


		// ------------------------------------------------------------------


		#region Base class method overrides
		/// <summary>
		/// Delivers a message to recipients.
		/// </summary>
		/// <param name="DestAddress">The destination address to deliver the message to</param>
		/// <param name="Info">The message itself and associated information</param>
		/// <returns>false if the transport refused to arrange for the message delivery</returns>
		protected internal override bool DeliverMessage(string DestAddress, MCMessageInfo Info)
		{
			if (DestAddress.Length > 0 && this.AddressValid(ref DestAddress))
			{
				DestAddress += "\0";
				if (DestAddress.IndexOf("|") == -1)
					throw new MCError(MCError.BadDestinationName);

				// Locate delimiters
				int d=0;
				while(DestAddress[d] != '|' && DestAddress[d] != '\0') ++d;
				if (DestAddress[d] == '\0') throw new MCError(MCError.BadDestinationName);

				// Extract Destination Messenger name
				string DMessenger;
				if (d>0) 
					DMessenger = DestAddress.Substring(0, d);
				else throw new MCError(MCError.BadDestinationName);
			
	
				// Extract DQueue name and check if it's 0-terminated
				d++;
				int f=d;
				while(DestAddress[d] != '\0') ++d;
				string DQueue;
				if((d-f)>0)
					DQueue = DestAddress.Substring(f, d-f);
				else throw new MCError(MCError.BadDestinationName);
			
				// Put data in MessageInfo
				Info.DQueue = DQueue;
				Info.DMessenger = DMessenger;
				Info.SMessenger = this.MessengerName;
				Info.Transport = this;

				// Set the State of the message to imsDispatching
				Info.State = MCMessageState.imsDispatching;
			
				// Put it on the queue
				// Lock the critical code section while doing this to avoid reading from OutgoingQueue
				//  in a ThreadPoolSender while writing
				lock(this) {
					MCBaseTransport.InsertInfoIntoQueueWithPriorities(this.OutgoingQueue, Info, false);
				
					// Kick the sender thread
					int i;
					OutgoingCount.ReleaseSemaphore(1, out i);
				}
				return true;
			}
			return false;
		}


		/// <summary>
		/// Activates the transport and creates the receiver thread on the MMF to
		///provide asynchronous message delivery.
		/// </summary>
		protected override bool DoSetActive()
		{
			if (this.Active)
			{
				if (this.MessengerName == null || this.MessengerName.Length == 0)
					throw new MCError(MCError.NoMessengerName);

				// ---create the sender thread, to send msgs from the outgoing queue---
				this.FSenderThread = null;
				
				// ---create the receiver thread, to receive msgs on the MMF---
				this.FReceiverThread = new MCMMFReceiverThread(true);
				this.FReceiverThread.ThreadObj.Name = TransportName + "_Receiver";
				try 
				{
					this.FReceiverThread.Initialize(this);
				}
				catch
				{
					this.FReceiverThread = null;
					throw;
				}
				
				this.FSenderThread = new MCMMFSenderThread(true);
				this.FSenderThread.ThreadObj.Name = TransportName + "_Sender";
				try 
				{
					this.FSenderThread.Initialize(this);
				}
				catch
				{
					this.FSenderThread = null;
					this.FReceiverThread = null;
					throw;
				}
				
				// start both threads
				this.FReceiverThread.ThreadObj.Start();
				this.FSenderThread.ThreadObj.Start();
			}
			else if (this.FSenderThread != null && this.FReceiverThread != null)
			{
				// Send the FStopEvent to the thread to terminate execution.
				this.FSenderThread.Terminated = true;
				this.FSenderThread.FStopEvent.Set();			// stop both threads
				this.FReceiverThread.Terminated = true;
				this.FReceiverThread.FStopEvent.Set();
				this.FReceiverThread.ThreadObj.Join();		// now wait for both threads to really terminate
				this.FSenderThread.ThreadObj.Join();

				// destroy them
				this.FReceiverThread.Close();
				this.FSenderThread = null;
				this.FReceiverThread = null;		// GC will dispose of them soon
				
				// Clear Outgoing Queue	
				if(this.OutgoingQueue != null) {
					lock (this.OutgoingQueue.SyncRoot)
					{
						while (this.OutgoingQueue.Count > 0)
						{
							CancelMessageByID(((MCMessageInfo)this.OutgoingQueue[0]).Message.MsgID, 
								MCError.Shutdown);
						}
					} }
			}

			return this.FActive;
		}
		#endregion Base class method overrides
	}
}
