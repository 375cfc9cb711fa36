// StringList keeps one object per string; MCSemaphore counts its releases.
using System.Threading;
using MsgConnect;
using Xunit;

public class CollectionsTests
{
    [Fact]
    public void StringList_KeepsObjectsWithStrings_CloneAndCaseSensitiveSort()
    {
        var l = new StringList();
        l.AddObject("a", 1);
        l.AddRange(new[] { "b", "c" });
        // AddRange adds b and c with null objects, so the objects are [1, null, null] and the last
        // null is at index 2.
        Assert.Equal(2, l.LastIndexOfObject(null));          // one object per added string
        // The order becomes c, b, a, and a and its object 1 both end up at index 2.
        l.Reverse();
        Assert.Equal("a", l[2]);
        Assert.Equal(2, l.IndexOfObject(1));                 // the object moved with its string

        var c = (StringList)l.Clone();
        Assert.Equal(l.Text, c.Text);
        Assert.Equal(2, c.IndexOfObject(1));

        var s = new StringList { CaseSensitive = true };
        s.Add("b"); s.Add("B");
        s.Sort();
        // An ordinal compare would put B (0x42) before b (0x62), so the expected order shows the
        // case-sensitive sort is not ordinal.
        Assert.Equal(new[] { "b", "B" }, s.ToArray());
    }

    [Fact]
    public void MCSemaphore_EachReleaseLetsOneWaiterThrough()
    {
        var sem = new MCSemaphore(0);
        sem.Release();
        Assert.True(sem.WaitOne(0));
        Assert.False(sem.WaitOne(0));

        int got = 0;
        var waiters = new Thread[2];
        for (int i = 0; i < waiters.Length; i++)
        {
            waiters[i] = new Thread(() => { if (sem.WaitOne(3000)) Interlocked.Increment(ref got); });
            waiters[i].Start();
        }
        // Gives both threads time to block in WaitOne before the two releases. The 3000 ms wait
        // bounds a failing run.
        Thread.Sleep(200);
        sem.Release(); sem.Release();
        foreach (var w in waiters) w.Join();
        Assert.Equal(2, got);
    }
}
