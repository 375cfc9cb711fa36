// StringList keeps one object per string.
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
        Assert.Equal(2, l.LastIndexOfObject(null));          // one object per added string
        l.Reverse();
        Assert.Equal("a", l[2]);
        Assert.Equal(2, l.IndexOfObject(1));                 // the object moved with its string

        var c = (StringList)l.Clone();
        Assert.Equal(l.Text, c.Text);
        Assert.Equal(2, c.IndexOfObject(1));

        var s = new StringList { CaseSensitive = true };
        s.Add("b"); s.Add("B");
        s.Sort();
        Assert.Equal(new[] { "b", "B" }, s.ToArray());
    }

}
