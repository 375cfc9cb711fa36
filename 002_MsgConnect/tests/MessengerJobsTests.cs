// MCMessenger's jobs beyond SendMessage, MCRouter, credentials and MCDataTree,
// on the LOCAL and UDP (127.0.0.1) transports, through the library's own classes.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using MsgConnect;
using Xunit;
using DataTree = global::MCDataTree.MCDataTree;

public class MessengerJobsTests
{
    // A messenger with one queue and one transport; Pump() dispatches its messages on a thread.
    sealed class Node : IDisposable
    {
        public readonly MCMessenger M = new MCMessenger();
        public readonly MCQueue Q = new MCQueue();
        public readonly MCBaseTransport T;
        Thread pump; volatile bool stop;

        /// <summary>
        /// Names the queue q to match the |q suffix in Addr. The transport is activated only after
        /// its Messenger is set.
        /// </summary>
        public Node(MCBaseTransport t, MCHandleMessageEvent handler = null)
        {
            Q.QueueName = "q"; Q.Messenger = M;
            if (handler != null)
            {
                var h = new MCMessageHandler(1, 1000, true);
                h.OnMessage += handler;
                Q.Handlers.Add(h);
            }
            T = t; t.Messenger = M; t.Active = true;
        }

        public Node Pump()
        {
            // Each pass waits up to 50 ms, so the stop flag is seen, and Dispose's Join returns,
            // within about one wait.
            pump = new Thread(() => { while (!stop) { M.WaitMessageEx(50); M.DispatchMessages(); } }) { IsBackground = true };
            pump.Start();
            return this;
        }

        public string Addr => T is MCUDPTransport u
            ? "UDP:127.0.0.1:" + u.MessengerPort + "|q"
            : "LOCAL:" + ((MCDirectTransport)T).TransportID + "|q";

        /// <summary>
        /// The pump stops before the transport goes inactive. pump is null on nodes that never
        /// called Pump.
        /// </summary>
        public void Dispose() { stop = true; pump?.Join(); T.Active = false; }
    }

    /// <summary>
    /// Binds port 0 to get a free loopback port, then closes it so the transport can bind the same
    /// port.
    /// </summary>
    static MCUDPTransport Udp()
    {
        var s = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
        int port = ((IPEndPoint)s.Client.LocalEndPoint).Port;
        s.Close();
        return new MCUDPTransport { MessengerAddress = "127.0.0.1", MessengerPort = port };
    }

    /// <summary>
    /// Param1 is 1 and Param2 is 2, so Echo's Result is the code plus 3; for example, Msg(7) gets
    /// 10.
    /// </summary>
    static MCMessage Msg(int code, string text = "") => MCMessenger.CreateMessageFromText(code, 1, 2, text, Encoding.ASCII, true);

    static void Echo(object s, MCHandleMessageEventArgs e) { e.Message.Result = e.Message.Param1 + e.Message.Param2 + e.Message.MsgCode; e.Handled = true; }

    // Pumps the client's messenger until cond holds (callbacks run in DispatchCompleteMessages).
    static bool PumpUntil(MCMessenger m, Func<bool> cond, int ms = 5000)
    {
        var end = DateTime.Now.AddMilliseconds(ms);
        while (!cond() && DateTime.Now < end) { m.WaitMessageEx(20); m.DispatchMessages(); }
        // Checks once more after the loop, so a condition met at the deadline still counts.
        return cond();
    }

    [Fact]
    public void PostMessage_SendMessageCallback_And_Timeout_OnLocal()
    {
        var got = new ManualResetEvent(false);
        using (var server = new Node(new MCDirectTransport(), (s, e) =>
        {
            // Code 9 sleeps for 1000 ms, longer than the 200 ms waits used below.
            if (e.Message.MsgCode == 9) Thread.Sleep(1000);
            if (e.Message.MsgCode == 5) got.Set();
            Echo(s, e);
        }).Pump())
        using (var client = new Node(new MCDirectTransport()))
        {
            // A post awaits no reply, so delivery is seen only through the server's event.
            client.M.PostMessage(server.Addr, Msg(5), null);
            Assert.True(got.WaitOne(5000), "posted message not delivered");

            int replied = -1; object data = null;
            // The user data passes through unchanged to the callback, and the Result is 7 + 1 + 2
            // = 10.
            client.M.SendMessageCallback(server.Addr, Msg(7), (object ud, ref MCMessage m) => { data = ud; replied = m.Result; }, "ud", null);
            Assert.True(PumpUntil(client.M, () => replied != -1), "callback not called");
            Assert.Equal(10, replied);
            Assert.Equal("ud", data);
            // A callback that throws leaves the complete queue free for the messenger's other threads.
            client.M.SendMessageCallback(server.Addr, Msg(7), (object ud, ref MCMessage m) => { throw new InvalidOperationException(); }, null, null);
            // The callback's exception leaves DispatchMessages and PumpUntil through this call.
            Assert.Throws<InvalidOperationException>(() => PumpUntil(client.M, () => false));
            // If the throw left the complete queue held, this second dispatcher would block and
            // the join would time out.
            var other = new Thread(() => client.M.DispatchMessages()) { IsBackground = true };
            other.Start();
            Assert.True(other.Join(2000), "complete queue left locked");

            var slow = Msg(9); int r;
            var t0 = DateTime.Now;
            // Returns false once 200 ms pass without a reply. The 900 ms bound stays below the
            // handler's 1000 ms sleep.
            Assert.False(client.M.SendMessageTimeout(server.Addr, ref slow, 200, false, null, out r));
            Assert.True((DateTime.Now - t0).TotalMilliseconds < 900, "timeout not honoured");
            // MaxTimeout bounds a plain SendMessage, which reports the timeout by throwing instead
            // of returning false.
            client.M.MaxTimeout = 200;
            var err = Assert.Throws<MCError>(() => { var m = Msg(9); client.M.SendMessage(server.Addr, ref m, null); });
            Assert.Equal(MCError.TransportTimeout, err.ErrorCode);
            // The late replies to the two timed-out messages (12) are dropped, not taken as this one's.
            client.M.MaxTimeout = 5000;
            var after = Msg(7);
            // The late replies to codes 9 would give 12, so getting 10 shows this reply is matched
            // to its own message.
            Assert.Equal(10, client.M.SendMessage(server.Addr, ref after, null));
            // DataSize is 4 while the buffer holds 8 bytes; the send still succeeds with Result
            // 10.
            var part = Msg(7, "abcdefgh"); part.DataSize = 4;        // a buffer longer than the message
            Assert.Equal(10, client.M.SendMessage(server.Addr, ref part, null));
        }
    }

    [Fact]
    public void Get_Peek_Wait_And_QueueStatus_OnQueueWithoutHandler()
    {
        // No handler on either queue, so messages stay queued for Get and Peek.
        using (var server = new Node(new MCDirectTransport()))
        using (var client = new Node(new MCDirectTransport()))
        {
            var none = new MCMessage();
            // On an empty queue, Peek returns false and WaitMessageEx(100) times out with false.
            Assert.False(server.M.PeekMessage(ref none));
            Assert.False(server.M.WaitMessageEx(100));

            client.M.PostMessage(server.Addr, Msg(3, "abcd"), null);
            client.M.PostMessage(server.Addr, Msg(4, "abcdefgh"), null);
            // The third message goes to a queue named other on the same messenger.
            client.M.PostMessage(server.Addr.Replace("|q", "|other"), Msg(3, "x"), null);

            // Blocks until at least one message has arrived.
            server.M.WaitMessage();
            int count, total, max;
            // The queue was created as q and asked for as Q; the counts cover only its two
            // messages. The total is both data sizes plus two headers, and the maximum is the
            // 8-byte one.
            server.M.GetQueueStatus("Q", 0, 0, out count, out total, out max);
            Assert.Equal(new[] { 2, 4 + 8 + 2 * MCMessage.SizeOf(), 8 + MCMessage.SizeOf() }, new[] { count, total, max });
            // Of the three posted messages only one carries code 4, and the expected count is 1.
            server.M.GetQueueStatus(null, 4, 4, out count, out total, out max);
            Assert.Equal(1, count);

            var peeked = new MCMessage();
            // Peek leaves the message queued, so the next Get returns the same MsgID.
            Assert.True(server.M.PeekMessage(ref peeked));
            Assert.Equal(3, peeked.MsgCode);
            var got = new MCMessage();
            server.M.GetMessage(ref got);
            Assert.Equal(peeked.MsgID, got.MsgID);
            Assert.Equal("abcd", Encoding.ASCII.GetString(got.Data));
            // Marks the first message done before taking the next one.
            server.M.MessageProcessed(ref got);
            server.M.GetMessage(ref got);
            // Messages come out in the order they were posted.
            Assert.Equal(4, got.MsgCode);
        }
    }

    [Fact]
    public void ForwardMessage_And_CancelMessage_OnLocal()
    {
        using (var last = new Node(new MCDirectTransport(), Echo).Pump())
        {
            // Declared before the lambda so the handler can reach middle.M once the node exists.
            Node middle = null; bool forwarded = false;
            middle = new Node(new MCDirectTransport(), (s, e) =>
            {
                var m = e.Message;
                // Passes the message on to last. Echo there gives 20 + 3 = 23, which comes back
                // through middle to the client.
                forwarded = middle.M.ForwardMessage(last.Addr, ref m, 5000, null);
                e.Handled = true;
            }).Pump();
            using (middle)
            using (var client = new Node(new MCDirectTransport()))
            {
                var msg = Msg(20);
                Assert.Equal(23, client.M.SendMessage(middle.Addr, ref msg, null));
                Assert.True(forwarded);

                // This node has no pump, so the message waits in its queue until fetched below.
                using (var idle = new Node(new MCDirectTransport()))
                {
                    bool called = false;
                    var m2 = Msg(21);
                    client.M.SendMessageCallback(idle.Addr, m2, (object ud, ref MCMessage m) => called = true, null, null);
                    // The first cancel removes the pending message; the second finds nothing and
                    // returns false.
                    Assert.True(client.M.CancelMessage(m2.MsgID));
                    Assert.False(client.M.CancelMessage(m2.MsgID));
                    var got = new MCMessage();
                    // Taking and finishing the message would normally produce a reply, but the
                    // cancelled callback must not run.
                    idle.M.GetMessage(ref got);
                    idle.M.MessageProcessed(ref got);
                    // Pumps for 300 ms; the return value is ignored because the callback must stay
                    // unrun.
                    PumpUntil(client.M, () => called, 300);
                    Assert.False(called, "cancelled message's callback ran");
                }
            }
        }
    }

    [Fact]
    public void Router_RoutesThroughAnotherMessenger_And_TranslateAddressRewrites()
    {
        var sources = new System.Collections.Generic.List<string>();
        Node dest = null;
        // The destination records the source it sees for each message, under a lock because the
        // pump thread writes while the test thread reads.
        using (dest = new Node(Udp(), (s, e) => { lock (sources) sources.Add(dest.M.GetMessageSource(ref e.Message)); Echo(s, e); }).Pump())
        using (var hop = new Node(Udp()).Pump())
        using (var client = new Node(Udp()))
        {
            // The router acts on the client's outgoing messages.
            var router = new MCRouter { Messenger = client.M };
            string destHost = "UDP:127.0.0.1:" + ((MCUDPTransport)dest.T).MessengerPort;
            string hopHost = "UDP:127.0.0.1:" + ((MCUDPTransport)hop.T).MessengerPort;
            string clientHost = "UDP:127.0.0.1:" + ((MCUDPTransport)client.T).MessengerPort;
            // Waits until exactly n sources are recorded, so each step checks its own message
            // arrived.
            Func<int, bool> arrived = n => SpinWait.SpinUntil(() => { lock (sources) return sources.Count == n; }, 5000);

            client.M.PostMessage(dest.Addr, Msg(30), null);            // direct
            Assert.True(arrived(1), "direct message not delivered");
            // A rule keyed by the destination's host part sends the message to the hop messenger,
            // which delivers it onward.
            router.SetRoutingRule(destHost, hopHost);                   // via the routing table
            client.M.PostMessage(dest.Addr, Msg(31), null);
            Assert.True(arrived(2), "routed message not delivered");

            router.ClearRoutingRules();                                 // via OnTranslateAddress
            string seen = null;
            // Turns off the routing table for this message and names the hop directly. The address
            // handed in is the host part without the queue.
            router.OnTranslateAddress += (s, e) => { seen = e.Address; e.UseDefaultRoutingTable = false; e.RouteTo = hopHost; };
            client.M.PostMessage(dest.Addr, Msg(32), null);
            Assert.True(arrived(3), "rewritten message not delivered");
            Assert.Equal(destHost, seen);
            client.M.MaxTimeout = 5000;                                 // the reply finds its way back
            var m = Msg(33);
            // Echo gives 33 + 3 = 36.
            Assert.Equal(36, client.M.SendMessage(dest.Addr, ref m, null));
            // The direct message shows the client as its source. The three relayed ones show the
            // hop, the last messenger they passed.
            Assert.Equal(new[] { clientHost, hopHost, hopHost, hopHost }, sources.ToArray());
        }
    }

    [Fact]
    public void RefusedCredentials_AreNotDelivered_OnUdp()
    {
        int handled = 0;
        using (var server = new Node(Udp(), (s, e) => { handled++; Echo(s, e); }).Pump())
        using (var client = new Node(Udp()))
        {
            // Trims trailing NUL bytes so a padded credential field still compares equal.
            server.M.OnValidateCredentials += (s, e) =>
                e.Handled = Encoding.ASCII.GetString(e.Credentials.UserName).TrimEnd('\0') == "alice"
                         && Encoding.ASCII.GetString(e.Credentials.Password).TrimEnd('\0') == "secret";
            client.M.MaxTimeout = 5000;

            var m = Msg(40);
            // Valid credentials are accepted, and the Result is 40 + 3 = 43.
            Assert.Equal(43, client.M.SendMessage(server.Addr, ref m, new MCMessageCredentials("alice", "secret")));
            // SendMessage reports the refusal to the sender by throwing WrongCredentials.
            var err = Assert.Throws<MCError>(() => { var b = Msg(40); client.M.SendMessage(server.Addr, ref b, new MCMessageCredentials("alice", "wrong")); });
            Assert.Equal(MCError.WrongCredentials, err.ErrorCode);
            // A post with an unknown user raises nothing at the sender. The short sleep below
            // allows for a delivery that must not happen.
            client.M.PostMessage(server.Addr, Msg(41), new MCMessageCredentials("mallory", "secret"));
            Thread.Sleep(300);
            // Only the first message reached the handler.
            Assert.Equal(1, handled);
        }
    }

    [Fact]
    public void DataTree_SaveLoadRoundTrip_And_CaseInsensitiveLookup()
    {
        string path = Path.GetTempFileName();
        try
        {
            var t = new DataTree();
            t.SetPath(path);
            // Writing a value creates the missing keys along its path, including \Server\Net\Deep
            // below.
            Assert.True(t.WriteInteger("\\Server\\Net", "Port", 1459));
            Assert.True(t.WriteWideString("\\Server\\Net", "Host", "box.local"));
            Assert.True(t.WriteBool("\\Server", "Enabled", true));
            Assert.True(t.WriteDouble("\\Server\\Net\\Deep", "Ratio", 2.5));
            Assert.True(t.WriteString("\\Server", "Name", Encoding.ASCII.GetBytes("nav")));
            Assert.True(t.Save());

            var u = new DataTree();
            u.SetPath(path);
            // Loads a second tree from the same file, so the reads below see only what was saved.
            Assert.True(u.Load());
            int port = 0; string host = null; bool on = false; double ratio = 0;
            // Key and value names are given in different case from how they were written, and
            // lookup still succeeds.
            Assert.True(u.ReadInteger("\\SERVER\\net", "PORT", 0, ref port));
            Assert.True(u.ReadWideString("\\server\\NET", "host", "", ref host));
            Assert.True(u.ReadBool("\\Server", "enabled", false, ref on));
            Assert.True(u.ReadDouble("\\server\\net\\DEEP", "Ratio", 0, ref ratio));
            Assert.Equal(new object[] { 1459, "box.local", true, 2.5 }, new object[] { port, host, on, ratio });
            byte[] name = null;
            Assert.True(u.ReadString("\\server", "NAME", null, ref name));
            Assert.Equal("nav", Encoding.ASCII.GetString(name));
            // KeyExists also ignores case.
            Assert.True(u.KeyExists("\\sErVeR\\nEt"));
            Assert.True(u.ValueExists("\\Server\\Net", "pOrT"));
            Assert.False(u.KeyExists("\\Server\\Missing"));
        }
        finally { File.Delete(path); }
    }

    [Fact]
    public void DataTree_LoadsMultiStringsAndTrailingComments()
    {
        string path = Path.GetTempFileName();
        try
        {
            // An empty item of a multi-string survives a binary save and load.
            var t = new DataTree();
            // The reader below must use binary mode too, so it parses the file the same way it was
            // written.
            t.SetPath(path); t.SetBinaryMode(true);
            // The first item is a zero-length byte array.
            Assert.True(t.WriteMultiString("\\K", "M", new System.Collections.ArrayList { new byte[0], Encoding.ASCII.GetBytes("b") }));
            Assert.True(t.Save());
            var u = new DataTree();
            u.SetPath(path); u.SetBinaryMode(true);
            Assert.True(u.Load());
            var m = new System.Collections.ArrayList();
            Assert.True(u.ReadMultiString("\\K", "M", m));
            Assert.Equal(new[] { "", "b" }, new[] { Encoding.ASCII.GetString((byte[])m[0]), Encoding.ASCII.GetString((byte[])m[1]) });

            // A multi-wide-string loaded over a value that once was one and now holds another type.
            var w = new DataTree();
            // No path is set; the tree is written to a stream instead.
            w.SetBinaryMode(true);
            Assert.True(w.WriteMultiWideString("\\K", "W", new System.Collections.ArrayList { "x" }));
            using (var f = File.Create(path)) w.SaveToStream(f);
            // Replaces W with an integer after the save.
            Assert.True(w.WriteInteger("\\K", "W", 1));
            // Reloading the saved stream from the root turns W back into the multi-wide-string.
            using (var f = File.OpenRead(path)) w.LoadKeyFromStream(new BinaryReader(f), "\\");
            var l = new System.Collections.ArrayList();
            Assert.True(w.ReadMultiWideString("\\K", "W", l));
            Assert.Equal(new object[] { "x" }, l.ToArray());

            // A comment after a value is not part of the value.
            File.WriteAllText(path, "[K]\nPort=5 ;port\nHost=box;name\n");
            var c = new DataTree();
            c.SetPath(path);
            Assert.True(c.Load());
            int port = 0; string host = null;
            Assert.True(c.ReadInteger("\\K", "Port", 0, ref port));
            Assert.True(c.ReadWideString("\\K", "Host", "", ref host));
            // A comment after a space and one right after the text are both cut off.
            Assert.Equal(new object[] { 5, "box" }, new object[] { port, host });
        }
        finally { File.Delete(path); }
    }

    [Fact]
    public void DataTree_KeyPaths()
    {
        var t = new DataTree();
        // Creating the key also makes it the current key.
        Assert.True(t.OpenKey("\\A\\B", true));
        Assert.Equal("\\A\\B", t.GetCurrentKey());
        // A relative name joins the current key, a trailing delimiter is dropped, an absolute path
        // stays as given, and an empty name gives the current key. OwnKey returns the last part
        // and ParentKey everything before it.
        Assert.Equal(new[] { "\\A\\B\\C", "\\A\\B\\C", "\\X\\Y", "\\A\\B", "Y", "\\X" },
            new[] { t.FullKey("C"), t.FullKey("C\\"), t.FullKey("\\X\\Y"), t.FullKey(""), t.OwnKey("\\X\\Y"), t.ParentKey("\\X\\Y") });

        // Deleting the current key leaves its parent current.
        Assert.True(t.Delete("\\A\\B", ""));
        // Writing recreates the deleted key \A\B, and the value lands there rather than in the
        // current key \A.
        Assert.True(t.WriteInteger("\\A\\B", "v", 1));
        Assert.True(t.ValueExists("\\A\\B", "v"));
        Assert.False(t.ValueExists("\\A", "v"));

        // A key renamed onto a sibling's name is refused, wherever the current key is.
        Assert.True(t.OpenKey("\\A\\C", true));
        Assert.True(t.OpenKey("\\X", true));
        // Fails because A already has a child C, even though the current key is \X.
        Assert.False(t.RenameKey("\\A\\B", "C"));
        Assert.True(t.OpenKey("\\", false));
        // The relative A resolves from the root. Its child B moves with it, so \Z\B exists below.
        Assert.True(t.RenameKey("A", "Z"));
        Assert.True(t.KeyExists("\\Z\\B"));

        // A move to a missing key or to the root keeps the entry; queries leave the tree and current key as they were.
        Assert.True(t.WriteInteger("\\Z", "m", 7));
        // A missing target fails, and the value stays in \Z.
        Assert.False(t.MoveEntry("\\Z", "m", "\\Missing"));
        // The root is a valid target.
        Assert.True(t.MoveEntry("\\Z", "m", "\\"));
        Assert.True(t.ValueExists("\\", "m"));
        // A missing key gives -1 for both counts.
        Assert.Equal(new[] { -1, -1 }, new[] { t.SubKeysCount("\\Nope"), t.ValuesCount("\\Nope") });
        Assert.True(t.EnumSubKeys("\\Z", new System.Collections.ArrayList()));
        Assert.True(t.EnumValues("\\Z", new System.Collections.ArrayList()));
        // The enumerations above leave the current key at the root.
        Assert.Equal("\\", t.GetCurrentKey());
        Assert.False(t.KeyExists("\\Nope"));

        // A new delimiter at the root makes the root the new delimiter.
        t.SetDelimiter('/');
        // The root's name follows the delimiter, and FullKey builds paths with the new delimiter.
        Assert.Equal("/", t.GetCurrentKey());
        Assert.Equal("/Q", t.FullKey("Q"));
    }
}
