/*
 * Checks that SortedListStringIndexer returns the list's keys by position in sorted order and sees
 * keys added after it was built. It also checks that a non-string key throws InvalidCastException
 * when it is read, not when the indexer is built.
 */
using System.Collections;
using Ixrevo.Drawing;

namespace Ixrevo.Tests;

public class SortedListStringIndexerTests
{
    [Fact]
    public void IndexFollowsSortOrderAndSeesLaterChanges()
    {
        var list = new SortedList { ["pear"] = 1, ["apple"] = 2 };
        var indexer = new SortedListStringIndexer(list);
        Assert.Equal("apple", indexer[0]);
        Assert.Equal("pear", indexer[1]);
        list["banana"] = 3;
        Assert.Equal(3, indexer.Count);
        // banana sorts between apple and pear, so it takes position 1 and pushes pear to 2.
        Assert.Equal("banana", indexer[1]);
    }

    [Fact]
    public void NonStringKeyFailsOnRead()
    {
        var indexer = new SortedListStringIndexer(new SortedList { [5] = "x" });
        Assert.Throws<InvalidCastException>(() => indexer[0]);
    }
}
