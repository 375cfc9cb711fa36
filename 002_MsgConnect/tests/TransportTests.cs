// The MMF (between two processes), UDP (127.0.0.1) and LOCAL transports and the
// transformers run under Mono on the native stand-ins in stubs/, used unlicensed.
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using MsgConnect;
using Xunit;

public class TransportTests
{
    /// <summary>
    /// Both MMF messenger names in this class share this prefix.
    /// </summary>
    static readonly string Session = @"Session\1\";

    // Replies with Result = MsgCode + Param1 + Param2 and the data reversed.
    static void Reverse(object s, MCHandleMessageEventArgs e)
    {
        var m = e.Message;
        m.Result = m.MsgCode + m.Param1 + m.Param2;
        // Clones before reversing so the buffer that arrived is not changed in place.
        if (m.Data != null) { m.Data = (byte[])m.Data.Clone(); Array.Reverse(m.Data); }
        e.Handled = true;
    }

    static byte[] Reversed(byte[] b) { b = (byte[])b.Clone(); Array.Reverse(b); return b; }

    static byte[] Text(int size)
    {
        // Numbered lines make each part of the text differ. The result is cut to exactly size
        // bytes.
        var sb = new StringBuilder();
        for (int i = 0; sb.Length < size; i++) sb.Append("line " + i + " of the message; ");
        return Encoding.ASCII.GetBytes(sb.ToString(0, size));
    }

    /// <summary>
    /// Sets the messenger before activating the transport. A serving node gets queue q and a pump
    /// that runs until Messenger is set back to null, which is why the finally blocks clear
    /// server.Messenger.
    /// </summary>
    static MCMessenger Join(MCBaseTransport t, bool serve)
    {
        var m = new MCMessenger();
        t.Messenger = m;
        t.Active = true;
        if (serve)
        {
            var q = new MCQueue { QueueName = "q", Messenger = m };
            q.OnUnhandledMessage += Reverse;
            new Thread(() => { while (t.Messenger != null) { m.WaitMessageEx(50); m.DispatchMessages(); } }) { IsBackground = true }.Start();
        }
        return m;
    }

    static int Send(MCMessenger m, string to, int code, ref byte[] data)
    {
        // Param1 is 1 and Param2 is 2, so Reverse returns the code plus 3.
        var msg = MCMessenger.CreateMessageFromBinary(code, 1, 2, data, true);
        int r = m.SendMessage(to, ref msg, null);
        // Hands back the reply's data, which Reverse has reversed.
        data = msg.Data;
        return r;
    }

    [Fact]
    public void Mmf_BetweenTwoProcesses_SendPostLargeAndErrors()
    {
        string peerName = Session + "TransportTestsPeer";
        string dir = Path.GetDirectoryName(typeof(TransportTests).Assembly.Location);
        // Redirected stdin keeps the peer alive until it is closed in finally, and stdout carries
        // its ready line.
        var peer = Process.Start(new ProcessStartInfo("mono", "\"" + Path.Combine(dir, "MmfPeer.exe") + "\" \"" + peerName + "\"")
            { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true });
        var t = new MCMMFTransport { MessengerName = Session + "TransportTests", MaxTimeout = 300000 };   // over 214 s, as the peer's
        try
        {
            // Waits until the peer's transport is active before sending to it.
            Assert.Equal("ready", peer.StandardOutput.ReadLine());
            var m = Join(t, false);
            m.MaxTimeout = 10000;
            string to = "MMF:" + peerName + "|q";

            byte[] data = Encoding.ASCII.GetBytes("hello");
            // 7 + 1 + 2 = 10, and the data comes back reversed.
            Assert.Equal(10, Send(m, to, 7, ref data));
            Assert.Equal("olleh", Encoding.ASCII.GetString(data));

            // Code 2 is posted with both params 0. The peer counts it and keeps its data.
            m.PostMessage(to, MCMessenger.CreateMessageFromText(2, 0, 0, "posted", Encoding.ASCII, true), null);
            data = new byte[1];
            // Code 3 answers with the post count, 1, and the last posted data.
            Assert.Equal(1, Send(m, to, 3, ref data));
            Assert.Equal("posted", Encoding.ASCII.GetString(data));

            byte[] big = Text(20000);                                   // five 4 KB blocks
            data = big;
            // 8 + 3 = 11, with all 20000 bytes reversed.
            Assert.Equal(11, Send(m, to, 8, ref data));
            Assert.Equal(Reversed(big), data);

            // A sender that ended holding the peer's free mutex: this message fails, the next one goes through.
            Mutex held = null;
            // The thread creates the mutex already owned and ends without releasing it, leaving it
            // abandoned.
            var gone = new Thread(() => held = new Mutex(true, peerName + "_MMFFreeMutex"));
            gone.Start(); gone.Join();
            // The first send after that fails with GenTransportFailure.
            Assert.Equal(MCError.GenTransportFailure, Assert.Throws<MCError>(() => { byte[] d = new byte[1]; Send(m, to, 1, ref d); }).ErrorCode);
            data = new byte[1];
            // The next send succeeds: 1 + 3 = 4.
            Assert.Equal(4, Send(m, to, 1, ref data));
            held.Close();

            // A messenger name nobody serves also gives GenTransportFailure.
            var e = Assert.Throws<MCError>(() => { byte[] d = new byte[1]; Send(m, "MMF:" + Session + "NoSuchMessenger|q", 1, ref d); });
            Assert.Equal(MCError.GenTransportFailure, e.ErrorCode);

            // A second transport under the peer's name cannot be activated while the peer holds
            // that name.
            var twin = new MCMMFTransport { MessengerName = peerName, Messenger = new MCMessenger() };
            Assert.Equal(MCError.MMFCreationFailed, Assert.Throws<MCError>(() => twin.Active = true).ErrorCode);
        }
        finally
        {
            // Closing stdin ends the peer's loop so it can exit.
            peer.StandardInput.Close();
            Assert.True(peer.WaitForExit(10000), "peer did not end");
            t.Active = false;
        }
    }

    [Fact]
    public void MessageInfo_StreamRoundTrip_And_Clone()
    {
        var info = new MCMessageInfo { DQueue = "q", RecvPath = "UDP:127.0.0.1:1459", RouteTo = "UDP:127.0.0.1:1460", Timeout = 5000, TransactID = 3 };
        var stream = new MemoryStream();
        // Writes, then rewinds the stream so ReadFromStream starts at the first byte.
        info.WriteToStream(stream);
        stream.Position = 0;
        var read = new MCMessageInfo();
        read.ReadFromStream(stream);
        Assert.Equal("q", read.DQueue);

        MCNotifyProc onTimeout = (object ud, ref MCMessage msg) => { };
        info.TimeoutProc = onTimeout;
        var clone = (MCMessageInfo)info.Clone();
        // 5000u matters: a boxed int 5000 does not equal a boxed uint, so an int literal would
        // fail the compare. The clone keeps the same TimeoutProc delegate.
        Assert.Equal(new object[] { "UDP:127.0.0.1:1459", "UDP:127.0.0.1:1460", 5000u, 3, onTimeout },
                     new object[] { clone.RecvPath, clone.RouteTo, clone.Timeout, clone.TransactID, clone.TimeoutProc });
    }

    static MCBaseTransport NewTransport(string kind)
    {
        if (kind == "LOCAL") return new MCDirectTransport();
        var s = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
        int port = ((IPEndPoint)s.Client.LocalEndPoint).Port;
        s.Close();
        return new MCUDPTransport { MessengerAddress = "127.0.0.1", MessengerPort = port };
    }

    static string Address(MCBaseTransport t) => t is MCUDPTransport u
        ? "UDP:127.0.0.1:" + u.MessengerPort + "|q"
        : "LOCAL:" + ((MCDirectTransport)t).TransportID + "|q";

    [Theory]
    [InlineData("LOCAL", false)]
    [InlineData("LOCAL", true)]
    [InlineData("UDP", false)]
    [InlineData("UDP", true)]
    public void LocalAndUdp_WithZLibAesAndSealing(string kind, bool crc32)
    {
        var server = NewTransport(kind);
        var client = NewTransport(kind);
        // Both ends get the same 16-byte key, compressor and sealer type, or the receiver could
        // not undo the sender's steps.
        foreach (var t in new[] { server, client })
        {
            var aes = new MCAESEncryption();
            aes.SetKey("", Encoding.ASCII.GetBytes("0123456789abcdef"));
            t.Compressor = new MCZLibCompression { CompressionLevel = 9 };
            t.Encryptor = aes;
            t.Sealer = crc32 ? (MCBaseSealing)new MCCRC32Sealing() : new MCAdlerSealing();
        }
        try
        {
            Join(server, true);
            var m = Join(client, false);
            m.MaxTimeout = 10000;
            byte[] text = Encoding.ASCII.GetBytes(new string('z', 3000)), data = text;   // UDP carries 512 bytes: compressed only
            // 9 + 3 = 12, with the text reversed on the way back.
            Assert.Equal(12, Send(m, Address(server), 9, ref data));
            Assert.Equal(Reversed(text), data);

            byte[] output, plain; int size, plainSize; bool ok;
            server.Sealer.Seal("", text, 100, out output, out size, out ok);   // only the first 100 bytes are sealed
            // Unsealing the 100-byte sealed output gives back 100 bytes.
            server.Sealer.UnSeal("", output, size, out plain, out plainSize, 0, out ok);
            Assert.True(ok);
            Assert.Equal(100, plainSize);

            server.Compressor.Compress("", text, text.Length, out output, out size, out ok);
            output[size - 1] ^= 1;                                              // corrupt the stored check value
            // Decompression reports failure through ok rather than by throwing.
            server.Compressor.Decompress("", output, size, out plain, out plainSize, 1, out ok);
            Assert.False(ok);

            foreach (int length in new[] { -1, 16 })                            // stored length below the blocks it came in
            {
                server.Encryptor.Encrypt("", text, 100, out output, out size, out ok);
                // Overwrites the four bytes at offset 4. Both values tried are too small for 100
                // bytes of input: -1 is negative, and 16 covers a single block.
                BitConverter.GetBytes(length).CopyTo(output, 4);
                // Decrypt also reports failure through ok.
                server.Encryptor.Decrypt("", output, size, out plain, out plainSize, server.Encryptor.GetID(), out ok);
                Assert.False(ok);
            }
        }
        finally
        {
            // The pump stops only after server.Messenger is cleared.
            server.Active = client.Active = false;
            server.Messenger = null;
        }
    }

    // A raw datagram: ints, single bytes and ASCII text in a row; the size field (offset 4) is filled in.
    static byte[] Datagram(params object[] parts)
    {
        var ms = new MemoryStream();
        var w = new BinaryWriter(ms);
        foreach (var p in parts)
            if (p is int n) w.Write(n); else if (p is byte b) w.Write(b); else w.Write(Encoding.ASCII.GetBytes((string)p));
        byte[] d = ms.ToArray();
        // The second int in parts is overwritten here with the datagram's total length.
        BitConverter.GetBytes(d.Length).CopyTo(d, 4);
        return d;
    }

    [Fact]
    public void Udp_BadDatagramsAreDropped_And_ServerModeRefusesToSend()
    {
        var server = (MCUDPTransport)NewTransport("UDP");
        var client = NewTransport("UDP");
        // The first int of every crafted datagram.
        const int sig = 1346652485;
        try
        {
            Join(server, true);
            // The server's routing is turned off, which the last crafted datagram needs.
            server.RoutingAllowed = false;
            var m = Join(client, false);
            m.MaxTimeout = 3000;
            // cut inside the header; sender block longer than the datagram; path longer than its block;
            // unknown compressor; routed while routing is off
            using (var raw = new UdpClient())
                foreach (var d in new[] {
                    Datagram(sig, 0, 0),
                    Datagram(sig, 0, 0, 0, 0, 1000, "127.0.0.1:1"),
                    Datagram(sig, 0, 0, 0, 0, 19, "127.0.0.1:1", (byte)0, (byte)0, 100, "ab"),
                    Datagram(sig, 0, 77, 0, 0, 26, "127.0.0.1:1", (byte)0, (byte)0, 0, 0, 1, "q", "data"),
                    Datagram(sig, 0, 0, 0, 0, 41, "127.0.0.1:1", (byte)0, (byte)0, 0, 15, "UDP:127.0.0.1:1", 1, "q", "data") })
                    raw.Send(d, d.Length, "127.0.0.1", server.MessengerPort);
            byte[] data = Encoding.ASCII.GetBytes("still here");
            // After the dropped datagrams the server still answers: 1 + 3 = 4, with the text
            // reversed.
            Assert.Equal(4, Send(m, Address(server), 1, ref data));
            Assert.Equal("ereh llits", Encoding.ASCII.GetString(data));

            var lone = (MCUDPTransport)NewTransport("UDP");
            lone.TransportMode = MCInetTransportMode.stmServer;          // receives only: no sender thread
            var lm = Join(lone, false);
            // Posting throws TransportInactive, and no message is left queued.
            var e = Assert.Throws<MCError>(() => lm.PostMessage(Address(server), MCMessenger.CreateMessageFromText(1, 0, 0, "x", Encoding.ASCII, true), null));
            Assert.Equal(MCError.TransportInactive, e.ErrorCode);
            Assert.Equal(0, lone.GetOutgoingMessagesCount());
            lone.Active = false;
        }
        finally
        {
            server.Active = client.Active = false;
            server.Messenger = null;
        }
    }

    [Fact]
    public void Errors_LocalToMissingTransport_UdpPacketTooLarge()
    {
        var local = new MCDirectTransport();
        var m = Join(local, false);
        // No LOCAL transport has this ID, so the send throws BadDestinationName.
        var e = Assert.Throws<MCError>(() => { byte[] d = new byte[1]; Send(m, "LOCAL:987654|q", 1, ref d); });
        Assert.Equal(MCError.BadDestinationName, e.ErrorCode);
        local.Active = false;

        var server = NewTransport("UDP");
        var client = NewTransport("UDP");
        Join(server, true);
        m = Join(client, false);
        // These transports have no compressor, so 600 data bytes go out as they are, and
        // SendMessage throws PacketTooLarge.
        e = Assert.Throws<MCError>(() => { byte[] d = new byte[600]; Send(m, Address(server), 1, ref d); });
        Assert.Equal(MCError.PacketTooLarge, e.ErrorCode);
        server.Active = client.Active = false;
        // Stops the server's pump thread.
        server.Messenger = null;
    }
}
