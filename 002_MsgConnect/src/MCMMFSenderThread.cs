using System;
using System.Threading;
using System.IO;
using System.Runtime.InteropServices;

namespace MsgConnect
{
	/// <summary>
	/// Sends the queued messages through the memory-mapped file of the receiving process.
	/// </summary>
	public class MCMMFSenderThread
	{
		protected internal Thread ThreadObj;
		protected internal bool Terminated;
		protected internal ManualResetEvent FStopEvent;
		protected internal long FCancelID;

		private MCMMFTransport Owner;

		public void Initialize(MCMMFTransport Owner)
		{
			this.Owner = Owner;
			FStopEvent = new ManualResetEvent(false);
		}

		public MCMMFSenderThread(bool suspended)
		{
			ThreadStart start = new ThreadStart(this.Execute);
			ThreadObj = new Thread(start);
			Terminated = false;

			if(!suspended)
			{
				ThreadObj.Start();
			}
		}

		~MCMMFSenderThread()
		{
			ThreadObj=null;
			FStopEvent.Close();
		}

		/// <summary>
		/// The thread execution method. Waits for new messages to be incoming and calls 
		///the appropriate methods to send them.
		/// </summary>
		protected void Execute()
		{
			while (!Terminated)
			{
				try
				{
					WaitHandle[] h = {FStopEvent,Owner.OutgoingCount};
					switch (WaitHandle.WaitAny(h, -1, false))
					{
						case 0:
							return;			// the thread will terminate now..
						case 1:
							SendMessage();
							break;
					}
					if (Terminated) return;
				}
				catch (Exception)  // no matter what, never give up until explicitly terminated
				{
				}
			}
		}


		/// <summary>
		/// Writes the message to the MMF
		/// </summary>
		protected void SendMessage()
		{
			MCMessageInfo pInfo = null;

			// Get the first MessageInfo from the list
			// Do a lock to avoid concurrent manipulation of the OutgoingQueue
			// Lock only to retrieve the item so the ThreadPoolSender is not blocked for too long
			lock(Owner) {
				lock (Owner.OutgoingQueue.SyncRoot)
				{
					for(int i = 0; i < Owner.OutgoingQueue.Count; i++) {
						switch (((MCMessageInfo)Owner.OutgoingQueue[i]).State) {
							case MCMessageState.imsDispatching :
							case MCMessageState.imsComplete : 
							case MCMessageState.imsFailed :
								pInfo = (MCMessageInfo)Owner.OutgoingQueue[i];
								Owner.OutgoingQueue.RemoveAt(i);
								break;
						}
						if (pInfo != null) break;
					}
				}
			}

			if(pInfo == null)
				return;

			string DMessenger = pInfo.DMessenger;
			if(DMessenger == "")		// doesn't have a destination name (strange..)
			{
				pInfo.MCError = MCError.GenTransportFailure;
				Owner.DeliveryFailed(pInfo);				// <<<<
				return;
			}

			// Open the MMF
			IntPtr mMFObject = MapFileWrapper.OpenFileMapping(
				MapFileWrapper.FILE_MAP_ALL_ACCESS,
				false,
				DMessenger + "_Mapping");
			if (mMFObject == IntPtr.Zero) {
				pInfo.MCError = MCError.GenTransportFailure;
				Owner.DeliveryFailed(pInfo);				// <<<<
				return;
			}

			// map the file mapping
			IntPtr mMFview = MapFileWrapper.MapViewOfFile(
				mMFObject,    // handle to file-mapping object
				MapFileWrapper.FILE_MAP_ALL_ACCESS, // read/write permission
				0,           // high-order 32 bits of file offset
				0,           // low-order 32 bits of file offset
				0);
			if (mMFview == IntPtr.Zero) {
				pInfo.MCError = MCError.GenTransportFailure;
				Owner.DeliveryFailed(pInfo);				// <<<<
				return;
			}
						
			// Read the MMFHeader from the MMF
			MCMMFHeader pMMFHeader = new MCMMFHeader();
			Marshal.PtrToStructure(mMFview, pMMFHeader);

			// --- SEND THE MESSAGE ---
			
			// FIRST create a stream to hold all the data to be sent
			MemoryStream SendStream = null;
			bool isNew;
			bool mutexOwned = false;
			Mutex TMMFFreeMutex = new Mutex(false, DMessenger + "_MMFFreeMutex", out isNew);
			SysEvent TReceiptEvent = SysEvent.OpenSysEvent(SysEvent.EVENT_ALL_ACCESS, false, DMessenger + "_ReceiptEvent");
			SysEvent TRequestEvent = SysEvent.OpenSysEvent(SysEvent.EVENT_ALL_ACCESS, false, DMessenger + "_RequestEvent");
			SysEvent TReplyEvent = SysEvent.OpenSysEvent(SysEvent.EVENT_ALL_ACCESS, false, DMessenger + "_ReplyEvent");
			try
			{
				try 
				{
					if (TMMFFreeMutex == null || TReceiptEvent == null || TRequestEvent == null || TReplyEvent == null)
						throw new MCError(MCError.GenTransportFailure);
					SendStream = new MemoryStream();
					BinaryWriter w = new BinaryWriter(SendStream);
					// -------WRITE THE FIRST BLOCK---------------
					// IF a Sender Messenger is present
					int LenSenderName = pInfo.SMessenger.Length;
					if(LenSenderName > 0) {
						// Write message length (4char Int32 - NOT preceeded by the '\0' character
						//  which indicates an empty messenger, but by the 4 chars which represent
						//  the Int32, since its value can never be 0).
						w.Write(LenSenderName);
					}
					// Copy messenger string into buffer
					w.Write(System.Text.Encoding.ASCII.GetBytes(pInfo.SMessenger));

					// Flush the writer
					w.Flush();

					// COPY MessageInfo
					pInfo.WriteToStream(SendStream);
					// ----END OF FIRST BLOCK----------

					// IF message is present
					if(pInfo.Message.DataSize > 0)
					{
						// Copy message into stream
						SendStream.Write(pInfo.Message.Data, 0, pInfo.Message.DataSize);
					}

					// Set initial position to zero
					SendStream.Position = 0;

					// mark the time and the timeouts
					DateTime now = DateTime.Now;
					long ticks_start = now.Ticks;
					int To = Owner.MaxTimeout;
					long ticks_end = ticks_start + (long)To * MCBaseConst.MSEC_TO_TICKS;

					// --- WAIT TO SEND THE FIRST BLOCK OF THE MESSAGE --

					WaitHandle[] h = new WaitHandle[2];
					//...but stop if we're asked to stop this thread
					h[0] = FStopEvent;
					// ...and only if the MMF is available
					h[1] = TMMFFreeMutex;

					int w_result1 = WaitHandle.WaitAny(h, To, false);
					// if the timeout ran
					if(w_result1 == 0 || w_result1 == MCBaseConst.WAIT_TIMEOUT)
						throw new MCError(MCError.TransportTimeout);
					mutexOwned = true;

					// --- SEND THE MESSAGE ---

					// Total size of the data to be sent
					pMMFHeader.dwDataSize = (int)SendStream.Length;
					
					while (SendStream.Position < SendStream.Length)
					{
						// Fill the next block header
						pMMFHeader.bIsFirst = (SendStream.Position == 0);
						pMMFHeader.dwErrorCode = 0;
						pMMFHeader.dwBlockStart = (int)SendStream.Position;
						if(pMMFHeader.dwMMFSize - 24 < SendStream.Length - SendStream.Position )
							pMMFHeader.dwBlockSize = pMMFHeader.dwMMFSize - 24;
						else
							pMMFHeader.dwBlockSize = (int)(SendStream.Length - SendStream.Position);
						Marshal.StructureToPtr(pMMFHeader, mMFview, false);

						// Write data on MMF
						byte[] data = new byte[pMMFHeader.dwBlockSize];
						SendStream.Read(data, 0, data.Length);
						MapFileWrapper.WriteArray(mMFview, 24, data);

						// notify receiver
						TRequestEvent.Set();			// TRequestEvent.PulseEvent(); causes occasional errors

						// Wait for the receiver to read the data
						//	and release the semaphore, at wich time the transfer is complete
						now = DateTime.Now;
						long ticks_now = now.Ticks;
						if(ticks_now < ticks_start) ticks_now += long.MaxValue - ticks_start;	// the timer jumped back, ouch
						if (ticks_now > ticks_end && To != -1)
							throw new MCError(MCError.TransportTimeout);
						else if (To != -1)				// wait state again
							To = (int)((ticks_end - ticks_now) / MCBaseConst.MSEC_TO_TICKS);
							
						h[0] = FStopEvent;
						h[1] = TReplyEvent;
						int w_result2 = WaitHandle.WaitAny(h, To, false);
						// if the timeout ran
						if(w_result2 == 0 || w_result2 == MCBaseConst.WAIT_TIMEOUT)
							throw new MCError(MCError.TransportTimeout);

						if(SendStream.Position < SendStream.Length)		// last block will get receipt confirmation
							TReceiptEvent.Set();		// TReceiptEvent.PulseEvent() might cause errors
					}

					// if a reply is expected, put the message back in the queue
					if(pInfo.State == MCMessageState.imsDispatching && pInfo.IsSendMsg &&
						pInfo.Message.MsgID != FCancelID)
					{
						lock(Owner) {
							lock (Owner.OutgoingQueue.SyncRoot)
							{
								// Set status to Waiting ...
								pInfo.State = MCMessageState.imsWaiting;

								//... and Put the message in the outgoing queue for acknowledgment
								Owner.OutgoingQueue.Add(pInfo);
							} }
					}
					else
						pInfo = null;

					// LAST ONE - acknowledge the last truly processed message
					TReceiptEvent.Set();
					
					TMMFFreeMutex.ReleaseMutex();
				}
				catch (Exception e)
				{
					if (mutexOwned || e is AbandonedMutexException)	// an abandoned mutex is acquired by the wait
						TMMFFreeMutex.ReleaseMutex();
					pInfo.MCError = e is MCError ? ((MCError)e).ErrorCode : MCError.GenTransportFailure;
					Owner.DeliveryFailed(pInfo);
				}
			}
			catch (Exception)
			{
			}
			finally
			{
				if (SendStream != null)
					SendStream.Close();
				SendStream = null;
				// Close & Free the MMF
				MapFileWrapper.UnmapViewOfFile(mMFview);
				SysUtils.CloseHandle(mMFObject);
				TMMFFreeMutex.Close();
				if (TReceiptEvent != null) TReceiptEvent.Close();
				if (TRequestEvent != null) TRequestEvent.Close();
				if (TReplyEvent != null) TReplyEvent.Close();
			}

		}
	}


}
