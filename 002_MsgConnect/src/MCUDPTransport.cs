/*
 * Runs a UDP message transport on top of MCSimpleTransport. Activation builds a receiver thread, a
 * sender thread, or both, depending on TransportMode. Both threads are initialized before either
 * is started. DeliverMessage splits a destination string into messenger, service and queue parts,
 * stores them on the message info, queues it and wakes the sender with a loopback datagram.
 * Deactivation sets each thread's Terminated flag, kicks and joins the threads, then cancels every
 * message still waiting in OutgoingQueue with a Shutdown error.
 */
using System;
using System.Collections.Generic;
using System.Net;


namespace MsgConnect
{
	/// <summary>
	/// Summary description for MCUDPTransport.
	/// </summary>
	/// 
	
	public class MCUDPTransport:MCSimpleTransport
	{
		protected bool FFailOnInactive;
		protected int FMessengerPort;
		protected string FMessengerAddress="0.0.0.0";
		protected MCInetTransportMode FTransportMode;
		protected MCUDPReceiverThread FReceiverThread;
		protected MCUDPSenderThread FSenderThread;
		protected bool FRoutingAllowed;
		protected bool FReuseServerPort;
		// "LocalInterface|Group|TTL|Loop" entries joined by the receiver and sender threads
		protected internal List<string> FMulticastList = new List<string>();
		public static int CONST_MAX_MSG_SIZE=512;

		public MCUDPTransport()
		{
			this.MessengerPort=1459;
			this.DefaultTransportName="UDP";
			this.FRoutingAllowed=true;

			this.FMessengerAddress="0.0.0.0";
			this.FFailOnInactive=false;
			this.FTransportMode=MCInetTransportMode.stmP2P;
			this.FReceiverThread=null;
			this.FSenderThread=null;
		}

		~MCUDPTransport()
		{
			this.Active=false;
			this.FReceiverThread=null;
			this.FSenderThread=null;
		}

		/// <summary>
		/// TCP/IP Only: Check to see if transport is active
		/// </summary>
		public bool FailOnInactive
		{
			get
			{
				return this.FFailOnInactive;
			}
			set
			{
				if(this.FFailOnInactive!=value)
				{
					this.FFailOnInactive=value;
				}
			}
		}

		public string MessengerAddress
		{
			get
			{
				return this.FMessengerAddress;
			}
			set
			{
				if(this.FMessengerAddress!=value)
				{
					bool WasActive=this.Active;
					this.Active=false;

				
					// The broadcast address is stored without a lookup. For any other value,
					// Dns.Resolve throws if the name cannot be resolved; Active has already been
					// set to false by then, so the transport stays inactive and the old address is
					// kept.
					if(value!="255.255.255.255")
					{
						Dns.Resolve(value); 
					}
				
						this.FMessengerAddress=value;
						this.Active=WasActive;
						
				}
			}
		}

		public int MessengerPort
		{
			get
			{ 
				return this.FMessengerPort;
			}
			set
			{
				if(this.FMessengerPort!=value)
				{
					bool WasActive=this.Active;
					this.Active=false;
					this.FMessengerPort=value;
					this.Active=WasActive;
				}
			}
		}

		public MCInetTransportMode TransportMode
		{
			get
			{ 
				return this.FTransportMode;
			}
			set
			{
				// Changing the mode while active stops the transport and starts it again, so the
				// new mode's threads are built.
				if(this.Active)
				{
					this.Active=false;
					this.FTransportMode=value;
					this.Active=true;
				}
				else
				{
					this.FTransportMode=value;
				}
				
			}
		}

		public bool ReuseServerPort
		{ 
			get
			{
				return this.FReuseServerPort;
			}
			set
			{
				this.FReuseServerPort=value;
			}
		}

		public bool RoutingAllowed
		{ 
			get
			{
				return this.FRoutingAllowed;
			}
			set
			{
				this.FRoutingAllowed=value;
			}
		}

		/// <summary>
		/// Send the message;
		/// 
		/// </summary>
		/// <param name="DestAddress">IP:PORT address</param>
		/// <param name="Info"></param>
		
		protected internal override bool DeliverMessage(string DestAddress, MCMessageInfo Info)
		{
 
			// AddressValid receives DestAddress by ref, so the parsing below works on whatever
			// string it leaves there.
			if((DestAddress.Length == 0)||(!this.AddressValid(ref DestAddress)))
				return false;

			// The appended NUL is a sentinel, so each scan below stops at the end of the string
			// without a separate length check.
			DestAddress+="\x00";

			if(DestAddress.IndexOf("|")==-1)
			{
				throw new MCError(MCError.BadDestinationName);
			}

			string recipient;
			string QService;
			string delivered;

			int i=0;	
			while((DestAddress[i]!='|') && (DestAddress[i]!='/') && (DestAddress[i]!=0))
			{
				i++;
			}
			if(DestAddress[i]==0)
			{
				throw new MCError(MCError.BadDestinationName);
			}


			if(i>0)
			{
				recipient=DestAddress.Substring(0,i);
			}
			else
			{
				throw new MCError(MCError.BadDestinationName);
			}


			int j=i;
			while((DestAddress[i]!='|') && (DestAddress[i]!=0))
			{
				i++;
			}
			if(DestAddress[i]==0)
			{
				throw new MCError(MCError.BadDestinationName);
			}
			QService=DestAddress.Substring(j,i-j);

			
			i++;
			j=i;
			while(DestAddress[i]!=0)
			{
				i++;
			}
			if(i-j>0)
			{
				delivered=DestAddress.Substring(j,i-j);
			}
			else
			{
				throw new MCError(MCError.BadDestinationName);
			}




			//Check the route list
			i=-1;	
			// The last '|' splits off the route. In "r1|Q", RouteTo is "r1" and DQueue is "Q".
			// When there is no '|', the whole string is the queue.
			for(int k=delivered.Length-1;k>=0;k--)
			{
				if(delivered[k]=='|')
				{
					i=k;
					break;
				}
			}
			if(i>=0)
			{
				Info.RouteTo=delivered.Substring(0,i);
				delivered=delivered.Remove(0,i+1);
				
			}

			Info.DQueue=delivered;
			Info.DMessenger=recipient;
			Info.URL=QService;
			
			Info.Transport=this;
			Info.State=MCMessageState.imsDispatching;

			// The sender check and the enqueue share one lock, so a message is queued only while a
			// sender thread exists. In server mode, or while inactive, an exception is thrown
			// instead.
			lock(this)
			{
				if(this.FSenderThread==null)
				{
					throw new MCError(MCError.TransportInactive); // server mode or inactive: nothing would send it
				}
				InsertInfoIntoQueueWithPriorities(this.OutgoingQueue,Info,false);
				this.FSenderThread.KickThread();
			}
			return true;
		}

		
		protected override bool DoSetActive()
		{
			// Without a messenger, nothing is created and the method returns false.
			if(this.FMessenger==null)
			{
				return false;
			}

			if(this.FActive)
			{
				this.FSenderThread=null;
				
				if((this.TransportMode==MCInetTransportMode.stmP2P)||(this.TransportMode==MCInetTransportMode.stmServer))
				{
					// The thread is created suspended, and Initialize binds its socket first. If
					// that fails, the reference is cleared and the exception is passed on.
					this.FReceiverThread=new MCUDPReceiverThread(true);
				
					this.FReceiverThread.ThreadObj.Name=this.TransportName+"_Receiver";

					try 
					{
						this.FReceiverThread.Initialize(this);
					}
					catch
					{
						this.FReceiverThread=null;
						throw;
					}
				}

				if((this.TransportMode==MCInetTransportMode.stmP2P)||(this.TransportMode==MCInetTransportMode.stmClient))
				{
					this.FSenderThread=new MCUDPSenderThread(true);
					this.FSenderThread.ThreadObj.Name=this.TransportName+"_Sender";
					try 
					{
						this.FSenderThread.Initialize(this);
					}
					catch
					{
						// A sender failure also drops the receiver that was already initialized,
						// so no half-built pair is left behind.
						this.FSenderThread=null;
						this.FReceiverThread=null;
						throw;
					}
				}

				// Threads are started only after both Initialize calls succeed, so a failure
				// leaves no running thread.
				if((this.TransportMode==MCInetTransportMode.stmP2P)||(this.TransportMode==MCInetTransportMode.stmServer))
				{
					this.FReceiverThread.ThreadObj.Start();
				}

				if((this.TransportMode==MCInetTransportMode.stmP2P)||(this.TransportMode==MCInetTransportMode.stmClient))
				{
					this.FSenderThread.ThreadObj.Start();
				}


			}//End if FActivate
			else
			{
				//ReceiverThread
			
					if(this.FSenderThread!=null)
					{
						// Terminated is set before the kick, so a thread woken by the datagram
						// sees the flag. The receiver is joined before the sender.
						this.FSenderThread.Terminated=true;
						this.FSenderThread.KickThread();
					}

					if(this.FReceiverThread!=null)
					{
						this.FReceiverThread.Terminated=true;
						this.FReceiverThread.KickThread();
						this.FReceiverThread.ThreadObj.Join();
					}
					if(this.FSenderThread!=null)
					{
						this.FSenderThread.ThreadObj.Join();
					}

					this.FSenderThread=null;
					this.FReceiverThread=null;




				if(this.OutgoingQueue!=null)
				{
					lock(this.OutgoingQueue.SyncRoot)
					{
						// This loop ends only once CancelMessageByID removes the entry at index 0.
						while(this.OutgoingQueue.Count>0)
						{
							this.CancelMessageByID(((MCMessageInfo)this.OutgoingQueue[0]).Message.MsgID,MCError.Shutdown);
						}
					}
				}

			}//End else not activate



			return this.FActive;
		}

		protected internal override void KickSender()
		{
			if(this.FSenderThread!=null)
			{
				this.FSenderThread.KickThread();
			}
		}

		protected internal override void SetInfoSMessenger (MCMessageInfo Info) 
		{
			if(this.FSenderThread!=null)
			{
				// SMessenger combines the send socket's local address with the configured
				// MessengerPort, not with the send socket's own port.
				Info.SMessenger=this.FSenderThread.FSendSocket.LocalAddress + ":" + this.MessengerPort.ToString();
			}
			else
			{
				Info.SMessenger=null;
			}
		}

		protected internal override void CancelMessageInSender(MCMessageInfo Info)
		{
			if(this.FSenderThread!=null)
			{
				// Only one cancel ID is held, so a later cancel replaces an earlier one that has
				// not yet been seen.
				this.FSenderThread.FCancelID=Info.Message.MsgID;
			}
		}

		protected internal override bool WasCancelled (MCMessageInfo Info) 
		{
			// This is false whenever there is no sender thread, even if the same ID was cancelled
			// before.
			return this.FSenderThread!=null && Info.Message.MsgID == this.FSenderThread.FCancelID;
		}		
	}
}
