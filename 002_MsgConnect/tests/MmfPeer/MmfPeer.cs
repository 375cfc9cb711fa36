// Second process of the cross-process MMF test: a messenger with queue "q" and an active
// MCMMFTransport named by args[0]. Replies to SendMessage with Result = MsgCode + Param1 + Param2
// and the data reversed; code 2 (posted) is counted; code 3 answers the count and the last posted
// data. Its transport waits up to 300 s (MaxTimeout). Prints "ready" once active and ends when its stdin closes.
using System;
using System.Threading;
using MsgConnect;

static class MmfPeer
{
    static int Main(string[] args)
    {
        int posts = 0; byte[] lastPost = null;
        var messenger = new MCMessenger();
        var queue = new MCQueue { QueueName = "q", Messenger = messenger };
        queue.OnUnhandledMessage += (s, e) =>
        {
            var m = e.Message;
            if (m.MsgCode == 2) { posts++; lastPost = m.Data; }
            m.Result = m.MsgCode == 3 ? posts : m.MsgCode + m.Param1 + m.Param2;
            m.Data = m.MsgCode == 3 ? lastPost : m.Data;
            if (m.Data != null && m.MsgCode != 3) { m.Data = (byte[])m.Data.Clone(); Array.Reverse(m.Data); }
            m.DataSize = m.Data == null ? 0 : m.Data.Length;
            e.Handled = true;
        };
        var transport = new MCMMFTransport { MessengerName = args[0], Messenger = messenger, MaxTimeout = 300000 };
        transport.Active = true;
        bool done = false;
        new Thread(() => { Console.In.ReadToEnd(); done = true; }) { IsBackground = true }.Start();
        Console.WriteLine("ready");
        while (!done) { messenger.WaitMessageEx(50); messenger.DispatchMessages(); }
        transport.Active = false;
        return 0;
    }
}
