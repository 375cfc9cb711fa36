/*
 * Sends the owning UDP transport's queued messages, one datagram per message. Initialize opens a
 * broadcast-enabled datagram socket on a system-chosen port and joins the configured multicast
 * groups. Execute waits on the inherited control socket and, only while OutgoingQueue holds an
 * entry in a sendable state, on the send socket becoming writable. SendMessage then takes the
 * first such entry through PrepareMessage, which frames it and marks it imsWaiting, and sends it
 * to its DMessenger address. MessageFailed removes finished or failed entries and reports failed
 * local sends to the messenger. The receiver thread shares the queue, so every access locks Owner.
 */
using System.IO;
using System.Net.Sockets;

namespace MsgConnect
{
    // ***********************************************************
    // TMCUDPSenderThread class 
    // ***********************************************************
    public class MCUDPSenderThread : MCUDPThread
    {
        /// <summary>
        /// Set to -1 in SendMessage's finally block after every send attempt, whatever the outcome.
        /// </summary>
        public long FCancelID = 0;
        public MCStdSocket FSendSocket = null;

        /// <summary>
        /// Holds the entry being sent only while SendMessage runs; its finally block clears it.
        /// </summary>
        protected internal MCMessageInfo FSendingInfo = null;

        public MCUDPSenderThread(bool suspended)
            : base(suspended)
        {
        }

        ~MCUDPSenderThread()
        {
            if (FSendSocket != null) FSendSocket.Close(false);
            FSendSocket = null;
        }
        public override void Initialize(MCUDPTransport AOwner)
        {
            base.Initialize(AOwner);
            FSendSocket = new MCStdSocket();
            FSendSocket.LocalAddress = Owner.MessengerAddress;
            // Port 0 lets the system choose the source port. The SMessenger written into each
            // datagram advertises MessengerPort instead, and the receiver replies to that port.
            FSendSocket.LocalPort = 0;
            MCSockConst.WinsockErrorCheck(FSendSocket.Init(MCSocketType.istDatagram));
            // Broadcast must be enabled for SendTo to accept a broadcast DMessenger.
            FSendSocket.Socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1);
            for (int index = 0; index < AOwner.FMulticastList.Count; index++)
            {
                // Entries read local|group|ttl|loop, and all four fields must be present; the loop
                // field runs to the end of the string. For example, "L|G|4|1" joins group G on
                // interface L with TTL 4 and loopback on.
                string Info = AOwner.FMulticastList[index];

                int oldpos = 0, newpos = oldpos;

                newpos = Info.IndexOf("|", oldpos);
                string Loc = Info.Substring(oldpos, newpos - oldpos);
                oldpos = newpos + 1;
                newpos = Info.IndexOf("|", oldpos);
                string Group = Info.Substring(oldpos, newpos - oldpos);
                oldpos = newpos + 1;
                newpos = Info.IndexOf("|", oldpos);
                string TTL = Info.Substring(oldpos, newpos - oldpos);
                oldpos = newpos + 1;
                // The TTL is parsed as an int and truncated to a byte, so 300 becomes 44.
                // Non-numeric text makes int.Parse throw.
                byte nTTL = (byte)(int.Parse(TTL));
                newpos = Info.Length;
                string LoopMode = Info.Substring(oldpos, newpos - oldpos);
                bool Loop = ((int.Parse(LoopMode)) == 0) ? false : true;

                MCSockConst.WinsockErrorCheck(FSendSocket.AddToMulticastCli(Group, nTTL, Loop));
            }
        }
        /// <summary>
        /// Always takes the entry out of OutgoingQueue, which also ends the entry after a
        /// successful send that needs no reply (reason 0). Only a nonzero reason for a local
        /// imsDispatching entry is reported. In that case the entry is marked imsFailed and added
        /// to the messenger's CompleteQueue, and CompleteEvent and any ReplyFlag are set. Messenger
        /// is locked before CompleteQueue. Clearing Info affects only the caller's variable.
        /// </summary>
        public void MessageFailed(int reason, ref MCMessageInfo Info, MCMessageState InfoState)
        {
            lock (Owner)
            {
                Owner.OutgoingQueue.Remove(Info);
            }

            if ((InfoState == MCMessageState.imsDispatching) && (reason != 0) && (!Info.Intermed))
            {
                Info.MCError = reason;
                lock (Owner.Messenger)
                {
                    lock (Owner.Messenger.CompleteQueue)
                    {
                        Info.State = MCMessageState.imsFailed;

                        Owner.Messenger.CompleteQueue.Add(Info);

                        Owner.Messenger.CompleteEvent.Set();
                        if (Info.ReplyFlag != null)
                        {
                            Info.ReplyFlag.Set();
                        }
                    }
                }
            }
            Info = null;
        }
        /// <summary>
        /// Returns when Terminated is set, when the control-socket pop fails, or when an exception
        /// occurs; SendMessage always returns true.
        /// </summary>
        public override void Execute()
        {
            System.Collections.ArrayList ReadSockets = new System.Collections.ArrayList(4);
            System.Collections.ArrayList WriteSockets = new System.Collections.ArrayList(4);
            bool retryMessage = false;
            while (!retryMessage && !Terminated)
            {
                try
                {
                    WriteSockets.Clear();
                    ReadSockets.Clear();
                    ReadSockets.Add(FSocket.Socket);

                    bool sentinel;
                    lock (Owner)
                    {
                        lock (this)
                        {
                            sentinel = false;
                            // This state set matches the one PrepareMessage picks from, so the
                            // send socket is watched only when PrepareMessage will find an entry.
                            // A UDP socket is nearly always writable, so watching it with an empty
                            // queue would make Select return at once and spin.
                            for (int index = 0; index < Owner.OutgoingQueue.Count; index++)
                            {
                                MCMessageInfo Info = (MCMessageInfo)Owner.OutgoingQueue[index];
                                if ((MCMessageState.imsComplete == Info.State) || (MCMessageState.imsFailed == Info.State) || (MCMessageState.imsDispatching == Info.State) || (MCMessageState.imsEmptyRequest == Info.State) || (MCMessageState.imsEmptyReply == Info.State))
                                {
                                    sentinel = true;
                                    break;
                                }
                            }
                        }
                    }

                    int count = 0;
                    lock (this)
                    {
                        if (sentinel)
                        {
                            WriteSockets.Add(FSendSocket.Socket);
                            // The timeout is in microseconds, about 35.8 minutes. An entry queued
                            // during a read-only wait is picked up once Select returns.
                            Socket.Select(ReadSockets, WriteSockets, null, int.MaxValue);
                            count = ReadSockets.Count + WriteSockets.Count;
                        }
                        else
                        {
                            Socket.Select(ReadSockets, null, null, int.MaxValue);
                            count = ReadSockets.Count;
                        }
                    }

                    if (count > 0)
                    {
                        if (ReadSockets.Contains(FSocket.Socket) && !Terminated)
                        {
                            if (!MCSocket.PopFromCtlSocket(FSocket))
                            {
                                retryMessage = true;
                                continue;
                            }
                        }
                        if (WriteSockets.Contains(FSendSocket.Socket))
                        {
                            if (!SendMessage()) retryMessage = true;
                        }
                    }
                }
                catch (System.Exception)
                {
                    retryMessage = true;
                }
            }
        }
        /// <summary>
        /// Sends at most one entry per call and always returns true. Oversize frames, unparsable
        /// addresses and socket errors fail the entry with PacketTooLarge, InvalidAddress or
        /// WrongSocketResult. After a successful send, only a local imsDispatching entry with
        /// IsSendMsg stays queued as imsWaiting, to be matched by a reply on OrigID; every other
        /// entry is removed through MessageFailed with reason 0.
        /// </summary>
        public bool SendMessage()
        {
            byte[] dataBuf;
            int dataLen;
            string saddr;
            int port, sent;
            MCMessageInfo Info;
            MCMessageState InfoState;

            if (PrepareMessage(out Info, out dataBuf, out dataLen, out InfoState))
            {
                FSendingInfo = Info;
                try
                {
                    // The limit applies to the whole framed datagram, header and sender block
                    // included, and it matches the receiver's buffer size.
                    if (dataLen <= MCUDPTransport.CONST_MAX_MSG_SIZE)
                    {
                        if (ParseRemoteAddr(Info.DMessenger, out saddr, out port))
                        {
                            if (FSendSocket.SendTo(dataBuf, dataLen, out sent, saddr, port) != 0)
                            {
                                MessageFailed(MCError.WrongSocketResult, ref Info, InfoState);
                            }
                            else if ((InfoState != MCMessageState.imsDispatching) || !Info.IsSendMsg || Info.Intermed)
                            {
                                MessageFailed(0, ref Info, InfoState);
                            }
                        }
                        else
                        {
                            MessageFailed(MCError.InvalidAddress, ref Info, InfoState);
                        }
                    }
                    else
                    {
                        MessageFailed(MCError.PacketTooLarge, ref Info, InfoState);
                    }
                }
                finally
                {
                    FSendingInfo = null;
                    FCancelID = -1;
                }
            }
            return true;
        }
        /// <summary>
        /// Writes the five header fields as little-endian 32-bit values in the order ReadHeader
        /// reads them. The writer is never disposed, so the stream stays open.
        /// </summary>
        protected void WriteHeader(MCInetHeader header, Stream s)
        {
            BinaryWriter writer = new BinaryWriter(s);
            writer.Write(header.dwSignature);
            writer.Write(header.dwDataSize);
            writer.Write(header.dwCompressID);
            writer.Write(header.dwEncryptID);
            writer.Write(header.dwSealID);
            writer = null;
        }
        /// <summary>
        /// Picks the first sendable entry under the owner lock and builds its complete datagram in
        /// DataBuf, returning false with empty outputs when none is queued. InfoState receives the
        /// entry's state before it is switched to imsWaiting. That switch removes the entry from
        /// the sendable set, so it is not sent twice.
        /// </summary>
        bool PrepareMessage(out MCMessageInfo AInfo, out byte[] DataBuf, out int DataLen, out MCMessageState InfoState)
        {
            MCMessageInfo Info = null;
            AInfo = null;
            DataBuf = null;
            DataLen = 0;
            InfoState = MCMessageState.imsQueued;

            lock (Owner)
            {
                int i;

                for (i = 0; i < Owner.OutgoingQueue.Count; i++)
                {
                    MCMessageInfo TestInfo = (MCMessageInfo)Owner.OutgoingQueue[i];
                    if ((MCMessageState.imsComplete == TestInfo.State) || (MCMessageState.imsFailed == TestInfo.State) || (MCMessageState.imsDispatching == TestInfo.State) || (MCMessageState.imsEmptyRequest == TestInfo.State) || (MCMessageState.imsEmptyReply == TestInfo.State))
                    {
                        Info = TestInfo;
                        break;
                    }
                }

                if (Info == null) return false;

                Info.SMessenger = FSendSocket.LocalAddress + ":" + Owner.MessengerPort.ToString();
                TDirectMemoryStream Stream = new TDirectMemoryStream();
                bool precoded = false;
                // An entry with EncodedMsg set was forwarded by the receiver thread. Its payload
                // and transformer IDs are reused unchanged instead of being serialized and encoded
                // again.
                if (Info.EncodedMsg != null) precoded = true;
                if (!precoded)
                {
                    Info.WriteToStream(Stream);
                    if (Info.Message.DataSize > 0)
                    {
                        Stream.Write(Info.Message.Data, 0, Info.Message.DataSize);
                    }
                }
                InfoState = Info.State;
                Info.State = MCMessageState.imsWaiting;

                MCInetHeader header = new MCInetHeader();
                if (precoded)
                {
                    header.dwCompressID = Info.CompressID;
                    header.dwEncryptID = Info.EncryptID;
                    header.dwSealID = Info.SealID;
                }
                else
                {
                    if (Owner.Compressor != null)
                    {
                        header.dwCompressID = Owner.Compressor.GetID();
                    }
                    else
                    {
                        header.dwCompressID = 0;
                    }

                    if (Owner.Encryptor != null)
                    {
                        header.dwEncryptID = Owner.Encryptor.GetID();
                    }
                    else
                    {
                        header.dwEncryptID = 0;
                    }

                    if (Owner.Sealer != null)
                    {
                        header.dwSealID = Owner.Sealer.GetID();
                    }
                    else
                    {
                        header.dwSealID = 0;
                    }
                }
                BinaryReader reader = new BinaryReader(Stream);

                if (precoded)
                {
                    DataLen = Info.EncodedLen;
                    DataBuf = Info.EncodedMsg;
                    Info.EncodedMsg = null;
                    Info.EncodedLen = 0;
                }
                else
                {
                    // The serialized message is copied out and the stream is emptied for reuse as
                    // the framing buffer. PrepareDataBlock then encodes the copy, and it gets the
                    // header IDs by ref so it can change them.
                    DataLen = (int)Stream.Length;
                    Stream.Position = 0;
                    DataBuf = reader.ReadBytes(DataLen);
                    Stream.SetLength(0);
                    Owner.PrepareDataBlock(FSendSocket.LocalAddress + ":" + Owner.MessengerPort.ToString(), DataBuf, DataLen, out DataBuf, out DataLen, ref header.dwEncryptID, ref header.dwCompressID, ref header.dwSealID);
                }

                header.dwSignature = 1346652485;
                // The receiver drops a datagram unless bytes 4 to 7 equal its length. This sum
                // therefore counts the header, the 4-byte block length, the messenger text, the
                // block's fixed bytes and strings in add, and the payload.
                header.dwDataSize = DataLen + (int)SizeOf.Header + Info.SMessenger.Length + 4;

                // add covers the sender block after the messenger text: 14 fixed bytes (the zero
                // byte, the command byte and three 4-byte lengths) plus the three strings. With
                // RecvPath and RouteTo empty and DQueue "q", add is 15. String lengths equal byte
                // counts because the strings are written as ASCII.
                int add = 4;
                add += 10;
                add = add + Info.RecvPath.Length + Info.RouteTo.Length + Info.DQueue.Length;

                header.dwDataSize = header.dwDataSize + add;

                BinaryWriter writer = new BinaryWriter(Stream, System.Text.Encoding.Default);

                WriteHeader(header, Stream);
                // This is the block length the receiver checks against the remaining datagram
                // bytes; for a 6-character SMessenger and an add of 15 it is 21.
                i = (Info.SMessenger.Length) + add;
                writer.Write(i);
                if (Info.SMessenger.Length > 0)
                {
                    writer.Write(System.Text.Encoding.ASCII.GetBytes(Info.SMessenger));
                }
                bool writtenadd = false;

                // The zero byte ends the messenger address for the receiver's scan, and the
                // command byte follows it.
                byte Val = 0;
                writer.Write(Val);
                Val = (byte)  Info.TransactCmd;
                writer.Write(Val);

                i = Info.RecvPath.Length;
                writer.Write(i);
                if (i > 0)
                {
                    writer.Write(System.Text.Encoding.ASCII.GetBytes(Info.RecvPath));
                }
                // RouteTo is written where the receiver reads its SMessenger, the forward target.
                i = Info.RouteTo.Length;
                writer.Write(i);
                if (i > 0)
                {
                    writer.Write(System.Text.Encoding.ASCII.GetBytes(Info.RouteTo));
                }
                i = Info.DQueue.Length;
                writer.Write(i);
                if (i > 0)
                {
                    writer.Write(System.Text.Encoding.ASCII.GetBytes(Info.DQueue));
                }

                writtenadd = true;

                if (!writtenadd)
                {
                    byte[] additional = new byte[add];
                    for (int pos = 0; pos < additional.Length; pos++)
                        additional[pos] = 0;
                    writer.Write(additional);
                    additional = null;
                }

                // The encoded payload follows the block, and then the whole stream is copied out
                // as the datagram.
                writer.Write(DataBuf, 0, DataLen);
                Stream.Position = 0;

                DataBuf = null;
                DataLen = (int)Stream.Length;
                reader = new BinaryReader(Stream);
                DataBuf = reader.ReadBytes(DataLen);
            }
            AInfo = Info;
            return true;
        }
    }
}
