/*
 * Receives UDP datagrams for the owning transport and turns each one into a delivered message, a
 * reply, or a message to forward. Initialize binds the receive socket to the owner's messenger
 * address and port, joins the configured multicast groups and allocates a reusable buffer, so it
 * must run before Execute. Execute waits on the inherited control socket and the receive socket
 * and hands each readable datagram to ReceiveMessage. ReceiveMessage checks the framing written by
 * the sender thread, resolves the sender address and route path, and then forwards the message,
 * delivers it, or matches it against the owner's OutgoingQueue. Owner is locked wherever the queue
 * or its transformers are read.
 */
using System.IO;
using System.Text;
using System.Net.Sockets;
using System.Collections;

namespace MsgConnect
{
    // ***********************************************************
    // TMCUDPReceiverThread class 
    // ***********************************************************
    public class MCUDPReceiverThread : MCUDPThread
    {
        /// <summary>
        /// Bound in Initialize and polled in Execute alongside the control socket FSocket.
        /// </summary>
        internal MCSocket FRecvSocket = null;
        /// <summary>
        /// One buffer is reused for every datagram, so ReceiveMessage copies the bytes into a
        /// stream before the next receive can overwrite them.
        /// </summary>
        protected byte[] FRecvBuffer = null;
        protected int FRecvBufSize;

        public MCUDPReceiverThread(bool suspended)
            : base(suspended)
        {
        }
        ~MCUDPReceiverThread()
        {
            if (FRecvSocket != null) FRecvSocket.Close(false);
            FRecvSocket = null;
            FRecvBuffer = null;
        }

        /// <summary>
        /// Each step goes through WinsockErrorCheck in order: create the datagram socket,
        /// optionally allow port reuse, then bind. The reuse option has to be set before Bind to
        /// take effect.
        /// </summary>
        public override void Initialize(MCUDPTransport AOwner)
        {
            base.Initialize(AOwner);
            FRecvSocket = new MCStdSocket();
            FRecvSocket.LocalAddress = Owner.MessengerAddress;
            FRecvSocket.LocalPort = Owner.MessengerPort;
            MCSockConst.WinsockErrorCheck(FRecvSocket.Init(MCSocketType.istDatagram));
            if (Owner.ReuseServerPort)
            {
                MCSockConst.WinsockErrorCheck(FRecvSocket.ReusePort());
            }
            MCSockConst.WinsockErrorCheck(FRecvSocket.Bind());

            // The buffer is sized to CONST_MAX_MSG_SIZE, the same limit the sender applies to a
            // whole framed datagram, so any datagram the sender accepts fits.
            int length = MCUDPTransport.CONST_MAX_MSG_SIZE;
            FRecvBufSize = length;
            FRecvBuffer = new byte[length];

            // search for multicast information
            for (int index = 0; index < AOwner.FMulticastList.Count; index++)
            {
                // Entries are '|'-separated text with the local interface first and the group
                // second; the receiver ignores any later fields. Each entry needs at least two '|'
                // characters, because a missing one makes IndexOf return -1 and Substring throw.
                string Info = AOwner.FMulticastList[index];

                int oldpos = 0, newpos = oldpos;

                // local interface
                newpos = Info.IndexOf("|", oldpos);
                string Loc = Info.Substring(oldpos, newpos - oldpos);
                oldpos = newpos + 1;
                newpos = Info.IndexOf("|", oldpos);
                string Group = Info.Substring(oldpos, newpos - oldpos);
                oldpos = newpos + 1;

                MCSockConst.WinsockErrorCheck(FRecvSocket.AddToMulticastSrv(Group, Loc));
            }
        }
        /// <summary>
        /// Checks each nonzero compress, encrypt and seal ID in the header against the ID of the
        /// owner's configured transformer; an ID of 0 means that step was not applied. A mismatch
        /// or a missing transformer clears that ID in the header and makes the result false, but
        /// the remaining checks still run. For example, dwEncryptID 7 with Owner.Encryptor null
        /// gives false and leaves dwEncryptID at 0.
        /// </summary>
        public bool IsTransformerOK(ref MCInetHeader Header)
        {
            bool result = true;
            lock (Owner)
            {
                if (Header.dwCompressID != 0)
                {
                    if (Owner.Compressor == null || Owner.Compressor.GetID() != Header.dwCompressID)
                    {
                        Header.dwCompressID = 0;
                        result = false;
                    }
                }

                if (Header.dwEncryptID != 0)
                {
                    if (Owner.Encryptor == null || Owner.Encryptor.GetID() != Header.dwEncryptID)
                    {
                        Header.dwEncryptID = 0;
                        result = false;
                    }
                }

                if (Header.dwSealID != 0)
                {
                    if (Owner.Sealer == null || Owner.Sealer.GetID() != Header.dwSealID)
                    {
                        Header.dwSealID = 0;
                        result = false;
                    }
                }
            }
            return result;
        }
        /// <summary>
        /// Loops until Terminated or retryMessage is set; despite its name, retryMessage ends the
        /// loop. ReceiveMessage returns true on every path, so the loop stops only on termination,
        /// a failed control-socket pop, or an exception from Select or the pop that reaches the
        /// outer catch.
        /// </summary>
        public override void Execute()
        {
            System.Collections.ArrayList ReadSockets = new System.Collections.ArrayList(4);
            bool retryMessage = false;
            while (!retryMessage && !Terminated)
            {
                try
                {
                    ReadSockets.Clear();
                    ReadSockets.Add(FSocket.Socket);
                    ReadSockets.Add(FRecvSocket.Socket);

                    int count = 0;
                    lock (this)
                    {
                        // The Select timeout is in microseconds, so int.MaxValue is about 35.8
                        // minutes. On a timeout the list comes back empty and the loop waits
                        // again.
                        Socket.Select(ReadSockets, null, null, int.MaxValue);
                        count = ReadSockets.Count;
                    }

                    if (count == 0)
                    {
                        continue;
                    }
                    // The control socket is serviced first, so a pending control signal is
                    // consumed before any datagram that became ready on the same wake-up.
                    if (ReadSockets.Contains(FSocket.Socket) && !Terminated)
                    {
                        if (!MCSocket.PopFromCtlSocket(FSocket))
                        {
                            retryMessage = true;
                            continue;
                        }
                    }
                    if (ReadSockets.Contains(FRecvSocket.Socket))
                    {
                        try
                        {
                            if (!ReceiveMessage()) retryMessage = true;
                        }
                        catch
                        {
                            // a datagram that cannot be read is dropped like other bad packets, and receiving goes on
                        }
                    }
                }
                catch
                {
                    retryMessage = true;
                }
            }
        }
        /// <summary>
        /// Reads the five little-endian 32-bit fields in the order WriteHeader writes them, 20
        /// bytes in all. The BinaryReader is never disposed, so the stream stays open for the
        /// caller.
        /// </summary>
        protected MCInetHeader ReadHeader(Stream s)
        {
            MCInetHeader result; ;

            result = new MCInetHeader();

            BinaryReader reader = new BinaryReader(s);
            result.dwSignature = reader.ReadInt32();
            result.dwDataSize = reader.ReadInt32();
            result.dwCompressID = reader.ReadInt32();
            result.dwEncryptID = reader.ReadInt32();
            result.dwSealID = reader.ReadInt32();
            reader = null;

            return result;
        }
        /// <summary>
        /// Reads one datagram and parses the sender's layout in order. It holds the 20-byte header,
        /// then a 32-bit sender-block length, then the sender block, then the encoded payload. The
        /// sender block is the ASCII messenger address, a zero byte, a command byte, and then
        /// RecvPath, the route target and DQueue, each as a 32-bit length plus ASCII bytes.
        /// Malformed, oversized or unacceptable datagrams are dropped by returning true, the same
        /// value as success, so Execute keeps running.
        /// </summary>
        public bool ReceiveMessage()
        {
            MCInetHeader Header;
            int i;
            string AMessenger;
            byte[] buffer;
            int size;
            TDirectMemoryStream stream, rstream;
            MCMessage AMsg = new MCMessage();
            MCMessageInfo AInfo, ReplyInfo = null;
            int recvcount, error;
            string remoteip;
            int remoteport;
            string SMessenger = "";
            string RecvPath = "";
            byte SCmdID = 0;
            string DMessenger = "";
            string DQueue = "";

            error = FRecvSocket.ReceiveFrom(FRecvBuffer, FRecvBufSize, out recvcount, out remoteip, out remoteport);

            // A receive error or a datagram of 7 bytes or fewer is ignored, because bytes 4 to 7
            // are needed for the length check.
            if ((error == 0) && (recvcount > 7))
            {
                // Bytes 4 to 7 are the header's dwDataSize in little-endian order and must equal
                // the received byte count. For a 120-byte datagram they are 0x78 0 0 0; truncated
                // or padded datagrams fail this check and are dropped.
                int verify = FRecvBuffer[4] + (FRecvBuffer[5] << 8) + (FRecvBuffer[6] << 16) + (FRecvBuffer[7] << 24);
                if (verify != recvcount) return true;

                // The limit is exclusive: a datagram exactly MaxMsgSize bytes long is dropped too.
                if (recvcount >= Owner.MaxMsgSize) return true;

                // The bytes are copied into a fresh stream, so FRecvBuffer can be reused and the
                // parse can work with stream positions.
                rstream = new TDirectMemoryStream();

                BinaryWriter writer = new BinaryWriter(rstream);
                writer.Write(FRecvBuffer, 0, recvcount);
                rstream.Position = 0;
                BinaryReader reader = new BinaryReader(rstream, System.Text.Encoding.Default);

                byte[] clientbuff = null;
                Header = ReadHeader(rstream);
                i = reader.ReadInt32();
                // The block length must fit in what remains of the datagram. A zero or negative
                // length leaves the messenger address empty.
                if (i > rstream.Length - rstream.Position) return true;
                if (i > 0)
                {
                    clientbuff = new byte[i];
                    clientbuff = reader.ReadBytes(i);
                    // The first zero byte ends the messenger address, and the routing fields
                    // follow it. With no zero byte, the whole block is the address and the routing
                    // fields stay empty.
                    for (int index = 0; index < i; index++)
                    {
                        if (clientbuff[index] == 0)
                        {
                            i = index; // trim the remaining zeros						
                            // Each length-prefixed string is checked against what remains in the
                            // block before it is read. A block that ends right after the zero byte
                            // makes ReadByte throw, and Execute's inner catch drops that datagram.
                            BinaryReader br2 = new BinaryReader(new System.IO.MemoryStream(clientbuff, index + 1, clientbuff.Length - index - 1));
                            SCmdID = br2.ReadByte();
                            int j = br2.ReadInt32();
                            if (j > br2.BaseStream.Length - br2.BaseStream.Position) return true;
                            RecvPath = System.Text.Encoding.ASCII.GetString(br2.ReadBytes(j), 0, j);
                            j = br2.ReadInt32();
                            if (j > br2.BaseStream.Length - br2.BaseStream.Position) return true;
                            SMessenger = System.Text.Encoding.ASCII.GetString(br2.ReadBytes(j), 0, j);
                            j = br2.ReadInt32();
                            if (j > br2.BaseStream.Length - br2.BaseStream.Position) return true;
                            DQueue = System.Text.Encoding.ASCII.GetString(br2.ReadBytes(j), 0, j);
                            break;
                        }
                    }
                    AMessenger = System.Text.Encoding.ASCII.GetString(clientbuff, 0, i);
                }
                else
                {
                    AMessenger = "";
                }

                string SenderIP;
                int SenderPort = 0;
                string SenderAddress = "";

                if (MCUDPThread.ParseRemoteAddr(AMessenger, out SenderIP, out SenderPort))
                {
                    if (SenderIP.CompareTo("0.0.0.0") != 0)
                    {
                        DMessenger = SenderIP + ":" + SenderPort.ToString();
                    }
                    else
                    {
                        DMessenger = remoteip + ":" + SenderPort.ToString();
                    }
                }
                else
                {
                    DMessenger = AMessenger;
                }
                AMessenger = DMessenger;
                SenderAddress = (string)DMessenger.Clone();
                // A non-empty SMessenger holds the route target and marks a datagram to forward.
                // This hop, written as RealTransportName():address, is put in front of RecvPath
                // with '|' between hops, so a RecvPath P becomes T:H:4000|P, where T is the
                // transport name.
                if (SMessenger.Length > 0)
                {
                    if (RecvPath.Length > 0)
                    {
                        RecvPath = Owner.RealTransportName() + ":" + AMessenger + "|" + RecvPath;
                    }
                    else
                    {
                        RecvPath = Owner.RealTransportName() + ":" + AMessenger;
                    }
                }
                // Only datagrams for local delivery need known transformers. Forwarded datagrams
                // keep their payload encoded, so their IDs are passed on unchecked.
                if (SMessenger.Length == 0)
                {
                    if (!IsTransformerOK(ref Header))
                    {
                        return true;
                    }
                }
                // Forwarded datagrams are dropped when the owner does not allow routing.
                if ((SMessenger.Length > 0) && (!Owner.RoutingAllowed))
                {
                    return true;
                }
                // Everything after the sender block is the encoded payload. A datagram without one
                // does nothing further.
                if (rstream.Position < rstream.Length)
                {
                    i = (int)rstream.Length - (int)rstream.Position;
                    buffer = new byte[i];
                    if (buffer == null)
                    {
                        throw new System.OutOfMemoryException();
                    }
                    try
                    {
                        buffer = reader.ReadBytes(i);
                        // The forward path keeps the payload encoded with its original transformer
                        // IDs, so the sender thread sends it as a precoded message without
                        // encoding it again. Setting Intermed keeps a failed forward out of the
                        // messenger's completion queue, and the new MsgID and StartTime start the
                        // forward's own timeout.
                        if (SMessenger.Length > 0)
                        {
                            AInfo = new MCMessageInfo(ref AMsg);
                            AInfo.SMessenger = SenderAddress;
                            AInfo.DMessenger = DMessenger;
                            AInfo.RouteTo = SMessenger;
                            AInfo.Intermed = true;
                            AInfo.RecvPath = RecvPath;
                            AInfo.EncodedMsg = buffer;
                            AInfo.EncodedLen = i;
                            AInfo.SealID = Header.dwSealID;
                            AInfo.EncryptID = Header.dwEncryptID;
                            AInfo.CompressID = Header.dwCompressID;
                            AInfo.Timeout = (uint)Owner.MsgTimeout;
                            AInfo.DQueue = DQueue;
                            AInfo.Message.MsgID = MCMessenger.GetMsgID();
                            AInfo.StartTime = (uint)System.Environment.TickCount;
                            // Cleared so the finally block passes null to MCMemFree instead of the
                            // array now held in EncodedMsg.
                            buffer = null;

                            Owner.RouteMessage(AInfo);
                        }
                        else if (Owner.UnprepareDataBlock(DMessenger, buffer, i, ref buffer, ref i, Header.dwEncryptID, Header.dwCompressID, Header.dwSealID))
                        {
                            stream = new TDirectMemoryStream();
                            try
                            {
                                // The decoded bytes hold the serialized message info followed by
                                // the message data, which is read next from the same stream.
                                stream.SetPointer(buffer, i);
                                AMsg.DataSize = 0;
                                AInfo = new MCMessageInfo(ref AMsg);
                                AInfo.ReadFromStream(stream);
                                AInfo.SMessenger = SenderAddress;
                                AInfo.DMessenger = DMessenger;
                                AInfo.Timeout = (uint)Owner.MsgTimeout;
                                AInfo.TransactCmd = (MCTransactCmd)SCmdID;
                                AInfo.RecvPath = RecvPath;
                                ReplyInfo = null;

                                // An imsDispatching state marks a new incoming message; any other
                                // state is a reply to an entry in the owner's OutgoingQueue.
                                if (AInfo.State == MCMessageState.imsDispatching)
                                {
                                    AInfo.Message.MsgID = MCMessenger.GetMsgID();
                                    // If fewer bytes remain than DataSize promises, a sender that
                                    // waits for an answer gets a failure back. The info is marked
                                    // imsFailed with GenTransportFailure and queued in
                                    // OutgoingQueue, where the sender thread's scan picks up
                                    // imsFailed entries and sends them.
                                    if (stream.Length - stream.Position < AInfo.Message.DataSize)
                                    {
                                        if (AInfo.IsSendMsg && !Terminated)
                                        {
                                            AInfo.MCError = MCError.GenTransportFailure;
                                            AInfo.State = MCMessageState.imsFailed;
                                            lock (Owner)
                                            {
                                                Owner.OutgoingQueue.Add(AInfo);
                                            }
                                        }
                                        AInfo = null;
                                        return true;
                                    }
                                    if (AInfo.Message.DataSize > 0)
                                    {
                                        AInfo.Message.Data = MCBaseConst.MCMemAlloc(AInfo.Message.DataSize);
                                        stream.Read(AInfo.Message.Data, 0, AInfo.Message.DataSize);
                                    }
                                    else
                                    {
                                        AInfo.Message.Data = null;
                                    }
                                    Owner.MessageReceived(AInfo);
                                }
                                else
                                {
                                    // Replies are matched on OrigID. The first matching queued
                                    // entry passes on its NotifyProc and is removed, so a second
                                    // reply with the same ID finds nothing.
                                    lock (Owner)
                                    {
                                        for (i = 0; i < Owner.OutgoingQueue.Count; i++)
                                        {
                                            if (((MCMessageInfo)Owner.OutgoingQueue[i]).OrigID == AInfo.OrigID)
                                            {
                                                ReplyInfo = (MCMessageInfo)Owner.OutgoingQueue[i];
                                                AInfo.NotifyProc = ReplyInfo.NotifyProc;
                                                Owner.OutgoingQueue.RemoveAt(i);
                                                break;
                                            }
                                        }
                                    }
                                }
                                // A reply with no matching queued entry is discarded.
                                if (ReplyInfo == null)
                                {
                                    AInfo = null;
                                }
                                else
                                {
                                    // If the waiting entry's data is of type bdtConst, that data
                                    // is left as it is. Any other type is replaced with the
                                    // reply's data, read from the stream right after the message
                                    // info.
                                    if (ReplyInfo.Message.DataType != MCBinDataType.bdtConst)
                                    {
                                        if (ReplyInfo.Message.Data != null)
                                        {
                                            ReplyInfo.Message.DataSize = 0;
                                            ReplyInfo.Message.Data = null;
                                        }
                                        ReplyInfo.Message.DataSize = AInfo.Message.DataSize;
                                        if (ReplyInfo.Message.DataSize > 0)
                                        {
                                            ReplyInfo.Message.Data = MCBaseConst.MCMemAlloc(ReplyInfo.Message.DataSize);
                                            stream.Read(ReplyInfo.Message.Data, 0, AInfo.Message.DataSize);
                                        }
                                        else
                                        {
                                            ReplyInfo.Message.Data = null;
                                        }
                                        AInfo.Message.Data = null;
                                        AInfo.Message.DataSize = 0;
                                    }
                                    // Result, error and state are copied for every matched reply,
                                    // whatever the data type, before ReplyReceived is called.
                                    ReplyInfo.Message.Result = AInfo.Message.Result;
                                    ReplyInfo.MCError = AInfo.MCError;
                                    ReplyInfo.State = AInfo.State;
                                    AInfo = null;
                                    Owner.ReplyReceived(ReplyInfo);
                                }
                            }
                            finally
                            {
                                stream.Close();
                                stream = null;
                            }
                        }
                    }
                    finally
                    {
                        MCBaseConst.MCMemFree(ref buffer);
                    }
                }
            }
            return true;
        }
    }
}
