using System;
using System.Threading;
using System.Runtime.InteropServices;	// To import stuff from kernel32.dll
using System.IO;

namespace MsgConnect
{
	/// <summary>
	/// 接管所有要接收到的数据
	/// </summary>
	public class MCMMFReceiverThread
	{
		protected internal Thread ThreadObj;
		protected internal bool Terminated;
		protected internal ManualResetEvent FStopEvent;
		private IntPtr FMapping;
		private Mutex FMMFFreeMutex;		// Semaphore for the MMF
		private SysEvent FReceiptEvent;		// Event to let the sender know block received
		private SysEvent FRequestEvent;		// Event to let the receiver know block waiting
		private SysEvent FReplyEvent;		// Event to let the sender know block reply
		private MCMMFTransport Owner;

		#region Constructor, Destructor and Initialize

		public MCMMFReceiverThread(bool suspended)
		{
			ThreadStart start = new ThreadStart(this.Execute);
			ThreadObj = new Thread(start);
			Terminated = false;

			if(!suspended)
			{
				ThreadObj.Start();
			}
		}


		public void Initialize(MCMMFTransport Owner)
		{
			this.Owner = Owner;
			SecurityAttributes pSec;
			object pDesc = new object();

			// ---Security Attributes object--
			if(OSRunning.IsWinNTUp)
			{
				// Initialize the security descriptor object
				if(!MapFileWrapper.InitializeSecurityDescriptor(out pDesc, MapFileWrapper.SECURITY_DESCRIPTOR_REVISION))
					throw new MCError(MCError.SecurityInitFailed);

				// Unrestrited access
				if(!MapFileWrapper.SetSecurityDescriptorDacl(ref pDesc, true, null, false))
					throw new MCError(MCError.SecurityInitFailed);

				// Initialize the security attributes object
				pSec = new SecurityAttributes();
				pSec.nLength=12;
				pSec.lpSecurityDescriptor = (IntPtr) pDesc;
				pSec.bInheritHandle = true;
			}
			else
				pSec = null;
			// --------------------------

			FStopEvent = new ManualResetEvent(false);

			// ----Mutexes, Events and MMF creation & mapping---------------------------

			// ---First creating the synchronization devices----
			bool IsNewMutex;
			FMMFFreeMutex = new Mutex(true, Owner.MessengerName + "_MMFFreeMutex", out IsNewMutex);
			// If the mutex already exists, then Initialize has already been called
			//  this means that another object used the same MessengerName
			//  to communicate with an instance of MMFTransport.
			if (!IsNewMutex) throw new MCError(MCError.MutexCreationFailed);

			FReceiptEvent = new SysEvent(ref pSec, false, false, Owner.MessengerName + "_ReceiptEvent");
			FRequestEvent = new SysEvent(ref pSec, false, false, Owner.MessengerName + "_RequestEvent");
			FReplyEvent = new SysEvent(ref pSec, false, false, Owner.MessengerName + "_ReplyEvent");
			// --- Synchronization objects complete ---

			// ---Create the file mapping object----
			IntPtr fileHandle = new IntPtr(-1);	// INVALID_HANDLE_VALUE
			FMapping = MapFileWrapper.CreateFileMapping(
				fileHandle,                        // use paging file
				ref pSec,                       // default security
				MapFileWrapper.PAGE_READWRITE,    // read/write access
				0,                              // max. object size - high word
				4096,        // max. object size - low word
				Owner.MessengerName + "_Mapping");            // name of mapping object
		
			uint lastError = SysUtils.GetLastError();
			if ((FMapping != IntPtr.Zero && lastError == MapFileWrapper.ERROR_ALREADY_EXISTS) || (FMapping == IntPtr.Zero && lastError != 0))
			{		// If ERROR_ALREADY_EXISTS is set, then another object used the same
				//  MessengerName to communicate with an instance of MMFTransport
				//  Another object (not necessairly MMFTransport) has already created a mapping
				//  with the same name (which is highly unlikely)
				throw new MCError(MCError.MMFCreationFailed);
			}

			// ---map the file mapping (create a view)---
			IntPtr mMFview = MapFileWrapper.MapViewOfFile(
				FMapping,     // handle to file-mapping object
				MapFileWrapper.FILE_MAP_ALL_ACCESS, // read/write permission
				0,           // high-order 32 bits of file offset
				0,           // low-order 32 bits of file offset
				0);
			if (mMFview == IntPtr.Zero) 
			{		// if this happens, the OS or memory are probably corrupted
				throw new MCError(MCError.MMFCreationFailed);
			}
			
			// Mark that the MMF is free by writing a 4096 in the first 4 bytes
			Marshal.WriteInt32(mMFview, 4096);

			// unmap the file mapping (close the view)
			MapFileWrapper.UnmapViewOfFile(mMFview);
		
			// MMF free, release the semaphore
			FMMFFreeMutex.ReleaseMutex();
		}

		~MCMMFReceiverThread()
		{
			Close();
		}

		/// <summary>
		/// Frees the MMF and its named objects, so that the MessengerName can be taken again.
		/// </summary>
		public void Close()
		{
			if (FMMFFreeMutex == null) return;
			GC.SuppressFinalize(this);
			ThreadObj = null;

			if (FMapping != IntPtr.Zero) SysUtils.CloseHandle(FMapping);
			FMMFFreeMutex.Close();
			FStopEvent?.Close();
			FReceiptEvent?.Close();
			FRequestEvent?.Close();
			FReplyEvent?.Close();
			FMMFFreeMutex = null;
		}


		#endregion Constructor, Destructor and Initialize




		// ------------------------------------------------------------



		#region Reception and message gathering
		/// <summary>
		/// The thread execution method. Waits for new messages to be delivered and calls 
		/// the appropriate methods to handle them.
		/// </summary>
		protected void Execute()
		{
			WaitHandle[] h = new WaitHandle[2];
			while (!Terminated)
			{
				try
				{
					h[0] = FStopEvent;
					h[1] = FRequestEvent;
					switch (WaitHandle.WaitAny(h, -1, false))
					{
						case 0:
							return;			// the thread will terminate now..
						case 1:
							ReceiveMessage();
							break;
					}
					if (Terminated) return;
				}
				catch (Exception)	// no matter what, never give up until explicitly terminated
				{
				}
			}
		}


		/// <summary>
		/// Reads the message from the MMF
		/// </summary>
		protected void ReceiveMessage()
		{
			try // general exception handler, to be always able to terminate the thread
			{
				// Open the message stream
				MemoryStream ReceiveStream = new MemoryStream();
				try
				{
					// Map the MMF
					IntPtr mMFview = MapFileWrapper.MapViewOfFile(
						FMapping,     // handle to file-mapping object
						MapFileWrapper.FILE_MAP_ALL_ACCESS, // read/write permission
						0,           // high-order 32 bits of file offset
						0,           // low-order 32 bits of file offset
						0);
					if (mMFview == IntPtr.Zero) 
					{
						return;
					}

					// Read the MMFHeader
					MCMMFHeader pMMFHeader = new MCMMFHeader();
					Marshal.PtrToStructure(mMFview, pMMFHeader);

					try
					{
						// Reset events and mark timeout
						FReceiptEvent.Reset();
						FReplyEvent.Reset();
						DateTime now = DateTime.Now;
						long ticks_start = now.Ticks;
						int To = Owner.MaxTimeout;
						long ticks_end = ticks_start + (long)To * MCBaseConst.MSEC_TO_TICKS;

						// get the total message size
						int TMS = pMMFHeader.dwDataSize;
						
						// and read from MMF
						do
						{
							Marshal.PtrToStructure(mMFview, pMMFHeader);
							
							// reposition if the block doesn't start at the current position
							if(pMMFHeader.dwBlockStart != ReceiveStream.Position)
							{
								ReceiveStream.Position = pMMFHeader.dwBlockStart;
							}

							// COPY BLOCK INTO MEMORY STREAM
							byte[] message = new byte[pMMFHeader.dwBlockSize];
							MapFileWrapper.ReadArray(mMFview, 24, message);	// 24 = sizeof(MMFHeader)
							ReceiveStream.Write(message, 0, pMMFHeader.dwBlockSize);

							// notify sender(s)
							FReplyEvent.Set();		// FReplyEvent.PulseEvent() is not very reliable!
							now = DateTime.Now;
							long ticks_now = now.Ticks;
							if(ticks_now < ticks_start) ticks_now += long.MaxValue - ticks_start;	// the timer jumped back, ouch
							if (ticks_now > ticks_end && To != -1)
								throw new MCError(MCError.TransportTimeout);
							else if (To != -1)				// wait state again
								To = (int)((ticks_end - ticks_now) / MCBaseConst.MSEC_TO_TICKS);
							
							WaitHandle[] h = new WaitHandle[2];
							h[0] = FStopEvent;
							h[1] = FReceiptEvent;
							int WaitResult = WaitHandle.WaitAny(h, To, false);
							if(WaitResult == 0)
								return;						// terminated by owner
							//--- END OF WAIT BLOCK FOR RECEIPT CONFIRMATION BLOCK ------------

							// WAIT TO RECEIVE MORE BLOCKS
							// Wait for the next block while the message isn't completed
							if(ReceiveStream.Length < TMS)
							{
								now = DateTime.Now;
								ticks_now = now.Ticks;
								if(ticks_now < ticks_start) ticks_now += long.MaxValue - ticks_start;	// the timer jumped back, ouch
								if (ticks_now > ticks_end && To != -1)
									throw new MCError(MCError.TransportTimeout);
								else if (To != -1)				// wait state again
									To = (int)((ticks_end - ticks_now) / MCBaseConst.MSEC_TO_TICKS);
							
								h[0] = FStopEvent;
								h[1] = FRequestEvent;
								WaitResult = WaitHandle.WaitAny(h, To, false);
								if(WaitResult != 1)				// terminated by owner or timed out
									return;						// the thread will terminate now..
								// else: FRequestEvent
							}
						}
						while(ReceiveStream.Length < TMS);
												
					}	// END OF MMFHEADER READ (message)
					// Close the MMF
					finally 	// just to make sure the MMF gets freed again
					{	// unmap the file mapping
						MapFileWrapper.UnmapViewOfFile(mMFview);
					}
					// ---END READ MESSAGE---


					//----reading the first block: Messenger String length + Messenger string and
					//											MessageInfo.----

					// Read the first four bytes to get the messenger string length
					MCMessageInfo pInfo = null;	// so that the editor thinks 'pinfo' is assigned at the end of the method
					ReceiveStream.Position = 0;
					if (ReceiveStream.Length < 4)
						return;				// we have to consider the possibility of larger lengths
					int SMLen = 0;
					for (int i=0; i<4; i++)
						SMLen |= (ReceiveStream.ReadByte() << (i*8));
					if (ReceiveStream.Length < SMLen + 124) return;

					// Read the messenger string
					string Messenger = "";
					if (SMLen > 0)
					{
						byte[] b = new byte[SMLen];
						ReceiveStream.Read(b, 0, SMLen);
						Messenger = System.Text.Encoding.ASCII.GetString(b, 0, SMLen);
					}

					// Create the MessageInfo object to get info on the message
					MCMessage Message = new MCMessage();
					Message.DataSize = 0;
					pInfo = new MCMessageInfo(ref Message);
					pInfo.SMessenger = Messenger;

					// Read the rest of MessageInfo from the stream
					pInfo.ReadFromStream(ReceiveStream);
					//--end of MessageInfo read

					if(pInfo.State == MCMessageState.imsDispatching)
					{
						//--------------start completing MessageInfo--------------

						pInfo.Message.MsgID = MCMessenger.GetMsgID();

						// test message size
						if ((ReceiveStream.Length-ReceiveStream.Position) < pInfo.Message.DataSize)
						{
							// Fail Cause Insuficient Memory
							if(pInfo.IsSendMsg && !Terminated)
							{
								pInfo.MCError = MCError.GenTransportFailure;
								pInfo.State = MCMessageState.imsFailed;
								lock(Owner) {
									lock (Owner.OutgoingQueue.SyncRoot)
									{
										// Put the message in the outgoing queue
										Owner.OutgoingQueue.Add(pInfo);
									}
								}
							}
							else
							{
								pInfo = null;	// GC will deallocate this
							}
							return;
						}
							
						// ---read the message from the stream---
						if(pInfo.Message.DataSize > 0)
						{
							pInfo.Message.Data = MCBaseConst.MCMemAlloc(pInfo.Message.DataSize);
							ReceiveStream.Read(pInfo.Message.Data, 0, pInfo.Message.DataSize);
						}
						else
						{
							pInfo.Message.Data = null;
						}
						//--end of reading-----it's time for more processing
		
			
						//--------fire the AOnCompleteMessage event and do extra processing---------
						Owner.MessageReceived(pInfo);							//<<<<<<
					}
					else
					{
						MCMessageInfo pSentInfo = null;
						lock(Owner) {
							lock(Owner.OutgoingQueue.SyncRoot)
							{
								//---look for the message in the SendQueue---
								for(int i = 0; i < Owner.OutgoingQueue.Count; i++)
									if(((MCMessageInfo)Owner.OutgoingQueue[i]).OrigID == pInfo.OrigID)
									{
										pSentInfo = (MCMessageInfo)Owner.OutgoingQueue[i];
										Owner.OutgoingQueue.RemoveAt(i);
										break;
									}
							} }
						//--end of SendQueue search
				
						if(pSentInfo == null)
						{
							pInfo = null;					
						}
						else
						{
							if ((System.Byte)pSentInfo.Message.DataType != MCBaseConst.mdtEmpty)	// not mdtEmpty
							{
								// free previous Message.Data, if any		
								if(pSentInfo.Message.Data != null) {
									pSentInfo.Message.DataSize = 0;
									pSentInfo.Message.Data = null;
								}
							
								pSentInfo.Message.DataSize = pInfo.Message.DataSize;
							
								// ---read the message from the stream---
								if(pSentInfo.Message.DataSize > 0)
								{
									pSentInfo.Message.Data = MCBaseConst.MCMemAlloc(pSentInfo.Message.DataSize);
									ReceiveStream.Read(pSentInfo.Message.Data, 0, pInfo.Message.DataSize);
								}
								else
								{
									pSentInfo.Message.Data = null;
								}
								//--end of reading-----it's time for more processing

								// free Message.Data field
								pInfo.Message.Data = null;
								pInfo.Message.DataSize = 0;
							}	 // end of mdtMessageInfo
							pSentInfo.Message.Result = pInfo.Message.Result;
							pSentInfo.MCError = pInfo.MCError;
							pSentInfo.State = pInfo.State;
							pInfo = null;
						
							//--------fire the AOnCompleteMessage event and do extra processing---------
							Owner.ReplyReceived(pSentInfo);
						}						//<<<<<<
					}
				}
				finally
				{
					ReceiveStream.Close();
					ReceiveStream = null;
				}

			}
			catch(Exception)
			{
			}
		}
		#endregion Message gathering & reception
	}
}
