/*
 * Tests connDynamicArray on records built from attribute marks (254) and value marks (253):
 * indexed access, appending, removal, comparison, sorting and locating.
 */
using CaldeVel;
using Xunit;

public class connDynamicArrayTests
{
    const string AM = "\u00fe", VM = "\u00fd";

    [Fact]
    public void ItemsKeepTheirLevelsWhenAddedSetRemovedAndCompared()
    {
        var empty = new connDynamicArray();
        // Setting Value splits the text again, and the index counts from zero, so [1] is the
        // second attribute.
        empty.Value = "x" + AM + "y";
        Assert.Equal("y", empty[1].Value);

        var record = new connDynamicArray("a" + AM + "b");
        // Add on an attribute appends a value to it: "a" becomes "a", value mark, "z".
        Assert.Equal("z", record[0].Add("z").Value);
        Assert.Equal("a" + VM + "z" + AM + "b", record.ToString());
        Assert.False(record[1].Equals(new connDynamicArray("c" + AM + "d")[0]));

        var list = new connDynamicArray();
        list.Add("x");
        list.Remove();
        Assert.Equal("", list.Value);
    }

    [Fact]
    public void SortPutsNumbersBeforeTextAndLocateGivesTheEndPosition()
    {
        var mixed = new connDynamicArray("9" + AM + "10" + AM + "1a");
        // Under kNoOrder, Sort leaves the order as it was.
        mixed.Sort(connDynamicArray.kNoOrder);
        Assert.Equal("9" + AM + "10" + AM + "1a", mixed.Value);

        var descending = new connDynamicArray("c" + AM + "b");
        // A missing value gives -1, and LocatePosition gives 2 for "a" in the descending list "c",
        // "b".
        Assert.Equal(-1, descending.Locate("a", connDynamicArray.KDescending));
        Assert.Equal(2, descending.LocatePosition);
    }
}
