using System;
using System.Collections;
using System.Threading;
using System.IO;
using System.Net.Sockets;

namespace MsgConnect
{
	internal class MCSocketTransportJob: MCInetTransportJob
	{
		private const int HANDSHAKE_SIGNATURE = 1346652485;

		private bool FHandshakeWaitingReply = false;
		private bool FInHandshake = false;
		
		public MCSocketTransportJob(): base()
		{
		}

		// HANDSHAKE
		//
		// request packet (sent immediately after the socket gets connected):
		//	header with the compression, encryption and sealing algorithm IDs,
		//	followed by the callback address
		// reply packet:
		//	header with the selected algorithm IDs (-1 if no agreement)
		
		public bool InHandshake
		{
			get 
			{
				return FInHandshake;
			}
			set
			{
				FInHandshake = value;
			}
		}


		protected override void UpdateConnectionContext()
		{
		}

		// returns true if handshake packet was sent
		protected bool HSPacketSent()
		{
			bool rtn = false;
			try
			{
				lock (this.Entry)
				{
					if ((Entry.FOutgoingStream != null) && ((long)Entry.FOutgoingStream.Length == (long)Entry.FOutgoingStream.Position))
					{
						rtn = true;
						FIsSending = false;
						Entry.FOutgoingStream = null;
					}
				}
			}
			catch
			{
			}
			return rtn;
		}

		// returns true if handshake reply was received & processed
		// returns handshake success of failure in Success
		protected bool HSReplyReceived(out bool Success)
		{
			MCInetHeader hdr;

			bool rslt = false;
			Success = false;
			try
			{
				lock (this.Entry)
				{
					rslt = (Entry.FIncomingStream != null) 
						   && (Entry.MsgSize > 0)
						   && (Entry.FIncomingStream.Length == Entry.MsgSize);
					if (rslt)
					{
						Entry.FIncomingStream.Position = 0;
						hdr = ReadHeader(Entry.FIncomingStream);
						BinaryReader Rdr = new BinaryReader(Entry.FIncomingStream);
						Rdr.ReadInt32();

						Success = ((hdr.dwEncryptID != -1)
										  && (hdr.dwCompressID != -1)
										  && (hdr.dwSealID != -1));
						// each algorithm must either be unused (0, unless fallback is
						// forbidden while we have one) or match ours

						// encryption algorith
						Success = Success && (
							((hdr.dwEncryptID == 0) && 
								 !(Owner.NoTransformerFallback && (Owner.Encryptor != null)))
							 || 
							((Owner.Encryptor != null) &&
							  (Owner.Encryptor.GetID() == hdr.dwEncryptID))
							);
					
						// compression algorithm
						Success = Success && (
							((hdr.dwCompressID == 0) && 
							  !(Owner.NoTransformerFallback && (Owner.Compressor != null)))
							 || 
							((Owner.Compressor != null) &&
							  (Owner.Compressor.GetID() == hdr.dwCompressID))
							);

						// sealing algorithm
						Success = Success && (
							((hdr.dwSealID == 0) && 
							  !(Owner.NoTransformerFallback && (Owner.Sealer != null)))
							 ||
							((Owner.Sealer != null) &&
							  (Owner.Sealer.GetID() == hdr.dwSealID))
							);

						if (Success)
						{
							// initiate transformer IDs
							Entry.EncryptID = hdr.dwEncryptID;
							Entry.CompressID = hdr.dwCompressID;
							Entry.SealID = hdr.dwSealID;
						}

						Entry.MsgSize = 0;
						Entry.FIncomingStream = null;
						this.IsReceiving = false;
					}
				}
			}
			catch
			{
			}
			return rslt;
		}

		// returns true if request was received
		protected bool HSRequestReceived()
		{
			MCInetHeader hdr;
			int AddrLen;
			string StrSndrAddr = "";

			bool rslt = false;
			try
			{
				lock (this.Entry)
				{
					rslt = (Entry.FIncomingStream != null) 
						   && (Entry.MsgSize > 0)
						   && (Entry.FIncomingStream.Length == Entry.MsgSize);
					if (rslt)
					{
						Entry.FIncomingStream.Position = 0;
						hdr = ReadHeader(Entry.FIncomingStream);
						BinaryReader Rdr = new BinaryReader(Entry.FIncomingStream);
						AddrLen = Rdr.ReadInt32();
						if (AddrLen > 0)
						{
							byte[] Buf = Rdr.ReadBytes(AddrLen);
							StrSndrAddr = System.Text.Encoding.ASCII.GetString(Buf, 0, Buf.Length);
							Entry.RemoteAddress = StrSndrAddr;
						}
						this.IsReceiving = false;
						Entry.MsgSize = 0;
						Entry.FIncomingStream = null;

						PrepareReplyForHandshake(ref hdr);
					}
				}
			}
			catch (Exception)
			{
			}
			return rslt;
		}

		protected bool PerformHandshake()
		{
			Thread ThisThread = System.Threading.Thread.CurrentThread;
			bool rslt = false;
			bool terminate = false;
			ArrayList rdFDs;
			ArrayList wrFDs;
			int selectRslt;

			while(!terminate)
			{
				if (!IsSending && !FHandshakeWaitingReply && (FTransporter.Direction == MCSocketDir.isdOutgoing))
				// only transporter has to send first, serving peer can't know nothing of us
				// until we connect ourselves
				{
					// prepare handshake request packet
					if (!PrepareMessageForHandshake())
						return false;
					FIsSending = true;
				}
				// initial select with ctl & transporter
				rdFDs = new ArrayList();
				wrFDs = new ArrayList();
				rdFDs.Add(this.FSocket.Socket);
				// wait for transporter
				if (IsReceiving ||
					((FTransporter.Direction == MCSocketDir.isdIncoming) && !IsSending)
					||													
					((FTransporter.Direction == MCSocketDir.isdOutgoing) && FHandshakeWaitingReply))
				{
					rdFDs.Add(this.FTransporter.Socket);
				}
				int S;
				if (Owner.InactivityTime > 0)
					S = ((int)(Owner.InactivityTime)) * 1000;
				else
					// maximal timeout if inactivity time is negative or zero
					S = Int32.MaxValue;

				if (IsSending)
				{
					wrFDs.Add(this.FTransporter.Socket);
					Socket.Select(rdFDs, wrFDs, null, S);
					selectRslt = rdFDs.Count + wrFDs.Count;
				}
				else
				{
					Socket.Select(rdFDs, null, null, S);
					selectRslt = rdFDs.Count;
				}

				switch (selectRslt)
				{
				case -1:
				case 0:
				{
					terminate = true;
				} break;
				default:
				{
					if ((rdFDs.Contains(this.FSocket.Socket)) && !getTerminated())
					{
						PopFromCtlSocket();
					}
					else if (rdFDs.Contains(this.FTransporter.Socket))
					{
						// a transporter wants a handshake from us - a packet with encryption etc. params (request)
						if (ReceiveData())
						{
							if (FTransporter.Direction == MCSocketDir.isdIncoming)
							// incoming - prepare reply
							{
								HSRequestReceived(); // because this thread instead of receiver accepts incoming message,
									// receiver doesn't need to know anything of handshake
							}
							else if (FTransporter.Direction == MCSocketDir.isdOutgoing)
							{
								// outgoing - handle reply
								if (HSReplyReceived(out rslt))
								// handshake finished - one way or another
									terminate = true;
							}
						}
						else
							terminate = true;
					}
					else if (wrFDs.Contains(this.FTransporter.Socket))
					{
						// send what we have prepared
						if (SendData())
						{
							if (Transporter.Direction == MCSocketDir.isdIncoming)
							{
								if (HSPacketSent())
								{
									// reply sent - ready for transferring
									rslt = true;
									terminate = true;
								}
							}
							else if (FTransporter.Direction == MCSocketDir.isdOutgoing)
							{
								if (HSPacketSent())
								// sent request packet to server socket
								// wait for it to reply
									FHandshakeWaitingReply = true;
							}
						}
					}
									
				} break;
				}
			}

			return rslt;
		}


		protected bool PrepareMessageForHandshake()
		{
			int AddrLen;
			MemoryStream HswStream;
			MCInetHeader hdr;

			bool rslt = false;
			Byte[] bufBytes;
			try
			{
				// load available algorithms
				lock (this.Owner)
				{
					if (Owner.Compressor != null)
						hdr.dwCompressID = Owner.Compressor.GetID();
					else
						hdr.dwCompressID = 0;

					if (Owner.Encryptor != null)
						hdr.dwEncryptID = Owner.Encryptor.GetID();
					else
						hdr.dwEncryptID = 0;

					if (Owner.Sealer != null)
						hdr.dwSealID = Owner.Sealer.GetID();
					else
						hdr.dwSealID = 0;
				}

				// add transporter's local socket address (IP/port) to the end of package
				// as ASCII string
				try
				{
					HswStream = new TDirectMemoryStream();
					lock (this.Entry)
					{
						bufBytes = System.Text.Encoding.ASCII.GetBytes(FTransporter.LocalAddress + ":" + Owner.MessengerPort);
						AddrLen = bufBytes.Length;
						hdr.dwSignature = HANDSHAKE_SIGNATURE;
						hdr.dwDataSize = 24 + AddrLen;
						Entry.FOutgoingStream = HswStream;
						BinaryWriter Wtr = new BinaryWriter(Entry.FOutgoingStream, System.Text.Encoding.Default);
						WriteHeader(hdr, Entry.FOutgoingStream);
						Wtr.Write(AddrLen);
						if (AddrLen > 0)
							Wtr.Write(bufBytes);
						Entry.FOutgoingStream.Position = 0;
						this.FIsSending = true;
					} // locked
					rslt = true;
				}
				catch
				{
				}
			}
			catch
			{
			}
			return rslt;
		}


		// back to replying - note that handshake header is not the message one!
		// because we have to distinguish it, in order to provide zero-size packet for reply
		protected bool PrepareReplyForHandshake(ref MCInetHeader RqHeader)
		{
			int Zero;
			TDirectMemoryStream HswStream;
			MCInetHeader hdr = new MCInetHeader() ;

			bool rslt = false;
			try
			{
				lock (this.Owner)
				{	
					// select compression, encryption and sealing algorithms

					if (	
						(Owner.Compressor != null)
						&& (Owner.Compressor.GetID() == RqHeader.dwCompressID)
						)
						hdr.dwCompressID = RqHeader.dwCompressID;
					else if
						(
						(Owner.NoTransformerFallback && (Owner.Compressor != null))
						&& (Owner.Compressor.GetID() != RqHeader.dwCompressID))
						hdr.dwCompressID = -1; // disaster
					else
						hdr.dwCompressID = 0;

					if (
						(Owner.Encryptor != null)
						&& (Owner.Encryptor.GetID() == RqHeader.dwEncryptID)
						)
						hdr.dwEncryptID = RqHeader.dwEncryptID;
					else if 
						(
						(Owner.NoTransformerFallback && (Owner.Encryptor != null))
						&& (Owner.Encryptor.GetID() != RqHeader.dwEncryptID))
						hdr.dwEncryptID = -1; // disaster
					else
						hdr.dwEncryptID = 0;

					if (
						(Owner.Sealer != null)
						&& (Owner.Sealer.GetID() == RqHeader.dwSealID)
						)
						hdr.dwSealID = RqHeader.dwSealID;
					else if
						(
						(Owner.NoTransformerFallback && (Owner.Sealer != null))
						&& (Owner.Sealer.GetID() != RqHeader.dwSealID))
						hdr.dwSealID = -1; // disaster
					else
						hdr.dwSealID = 0;
				}
				HswStream = new TDirectMemoryStream();
				// set mode based on handshake result!
				Entry.CompressID = hdr.dwCompressID;
				Entry.EncryptID = hdr.dwEncryptID;
				Entry.SealID = hdr.dwSealID;
				lock (this.Entry)
				{
					hdr.dwSignature = HANDSHAKE_SIGNATURE;
					hdr.dwDataSize = 24;
					Entry.FOutgoingStream = HswStream;
					BinaryWriter Wtr = new BinaryWriter(Entry.FOutgoingStream, System.Text.Encoding.Default);
					WriteHeader(hdr, Entry.FOutgoingStream);
					Zero = 0;
					Wtr.Write(Zero);
					// set read position of stream to the beginnig
					Entry.FOutgoingStream.Position = 0;
					this.FIsSending = true;
				} // locked
				rslt = true;
			}
			catch
			{
			}
			return rslt;
		}


		// SEND/RECV OF HANDSHAKE PACKETS

		// will return if failure is detected ... FIncomingStream is set (not null) within this func when entire msg is read
		protected override bool ReceiveData()
		{
			int Received;
			int WillRead;
			uint i32;

			bool rslt = false;
			try
			{
				lock (this.Entry)
				{ // modifying message size and position is a locked op! no independent calls allowed

					if (!IsReceiving) // packet begin was not received yet
					{
						int Rcode;
						// if amount of read bytes is less than expected number,
						// we read *remaining* portion of the message on next call.

						// process negative message size - this controls sequential
						// reading of the message begin
						if (Entry.MsgSize < 0)
						{
							Rcode = FTransporter.Receive(this.FIncomingBuffer, -(int)Entry.MsgSize,
								8, out Received);
						}
						else
						{
							Rcode = FTransporter.Receive(FIncomingBuffer, 0, 8, out Received);
						}
						if ((Rcode == 0) && (Received > 0))
						{
							FblInSessionTransferred += Received;
							FblInMsgTransferred += Received;

							if ((Received + -Entry.MsgSize) < 8)
							{
								// we could not have validated header, so just
								// subtract size of data read and wait for rest of it
								Entry.MsgSize -= (int)Received;
								rslt = true;
							}
							else
							{
								UInt32 Sig;
								Sig  = (UInt32)FIncomingBuffer[3] << 24;
								Sig |= (UInt32)FIncomingBuffer[2] << 16;
								Sig |= (UInt32)FIncomingBuffer[1] << 8;
								Sig |= (UInt32)FIncomingBuffer[0];
								if ((
									 ((Received + -Entry.MsgSize) >= 4))
									&& (Sig != HANDSHAKE_SIGNATURE))
								{
									// only verify signature if amount of read data is sufficient
									Entry.MsgSize = 0;
									// stop execution branch: still rslt = false
								}
								else
								{
									Received += -Entry.MsgSize;

									i32  = (UInt32)FIncomingBuffer[7] << 24;
									i32 |= (UInt32)FIncomingBuffer[6] << 16;
									i32 |= (UInt32)FIncomingBuffer[5] << 8;
									i32 |= (UInt32)FIncomingBuffer[4];
									Entry.MsgSize = (Int32)i32;

									// the announced size covers at least the data already read
									if (Entry.MsgSize < Received)
									{
										Entry.MsgSize = 0;
										return false;
									}

									// check size requirements
									Monitor.Exit(this.Entry);
									lock(this.Owner)
									{
										Monitor.Enter(this.Entry);
										if (Owner.MaxMsgSize != 0 && Entry.MsgSize > Owner.MaxMsgSize)
										{
											Entry.MsgSize = 0;
											return false;
										}
										else
										{
											// if incoming caches are used and message size is big - build temp cache
											// to minimize memory usage
											if (!FInHandshake && Owner.UseTempFilesForIncoming && (Int32)i32 > Owner.IncomingMemoryThreshold)
												Entry.FIncomingStream = new TTempFileStream(Owner.TempFilesFolder);
											else
												Entry.FIncomingStream = new TDirectMemoryStream();
										}
									}
									// we store entire received portion in cache now
									Entry.FIncomingStream.Write(FIncomingBuffer, 0, Received);
									IsReceiving = true;
									rslt = true;
								}
							}
						}
					} // receive packet begin
					else // receive in progress
					{
						int fillLev = (int)Entry.MsgSize - (int)Entry.FIncomingStream.Length;
						// define *that* amount of data will be read
						if (fillLev > this.FblToRecv)
							WillRead = (int)this.FblToRecv;
						else 
							WillRead = fillLev;
						//
						if (FTransporter.Receive(this.FIncomingBuffer, 0, WillRead, out Received) == 0)
						{
							FblInSessionTransferred += Received;
							FblInMsgTransferred += Received;
							// write to incoming stream
							Entry.FIncomingStream.Write(FIncomingBuffer, 0, Received);
							// check message length
							if (Entry.MsgSize == Entry.FIncomingStream.Length)
							{
								// message finished - declare reception end
								IsReceiving = false;
							}
							rslt = true;
						}
					} // partial message receive
				} // lock this.Entry
			}
			catch (Exception)
			{
			}
			return rslt;
		}

		protected override bool SendData()
		{
			int Sent;
			int WillSend;

			System.Boolean rslt = false;
			try
			{
				if (IsSending)
				{
					lock (this.Entry)
					{
						if (FEntry.FOutgoingStream.Length - FEntry.FOutgoingStream.Position < FblToSend)
							WillSend = (int)(FEntry.FOutgoingStream.Length - FEntry.FOutgoingStream.Position);
						else
							WillSend = (int)FblToSend;

						// real stream reading is performed with regard of speed limits
						FEntry.FOutgoingStream.Read(FOutgoingBuffer, 0, WillSend);
						if (FTransporter.Send(FOutgoingBuffer, 0, WillSend, out Sent) == 0)
						{
							FblOutSessionTransferred += Sent;
							FblOutMsgTransferred += Sent;
							FEntry.FOutgoingStream.Position -= WillSend - Sent;
							rslt = true;
						}
					}
				}
			}
			catch
			{
			}
			return rslt;
		}
		// END OF HANDSHAKE

		protected override void SetTransporterAddress(ref MCInetConnectionEntry Ent, ref MCSocket Transp)
		{
			int rPort = 0;
			string rAddr = null;
			string aEnt = Ent.RemoteAddress;
			int Proto = 0;
			ParseRemoteAddr(aEnt, out Proto, out rAddr, out rPort);
			
			Transp.RemoteAddress = rAddr;
			Transp.RemotePort = rPort;
		}


		protected override bool PostConnectionStep()
		{
			// no matter what handshake result is, it eighter succeeded, and we're transporting
			// data, or it failed, and we must close connection without any further work with us
			System.Boolean hsRslt = this.PerformHandshake();
			return hsRslt;
		}
	}
}
