/*
 * Tests connFunctions' pass-through calls on a record with three attributes, whose second
 * attribute has two values, the second of which has two subvalues. It also checks the digit
 * helpers, the split of server messages at "¡¡", and conversions that round-trip.
 */
using CaldeVel;
using Xunit;

public class connFunctionsTests
{
    readonly connFunctions fu = new connFunctions();
    /// <summary>
    /// Marks 254, 253 and 252 divide attributes, values and subvalues in turn.
    /// </summary>
    const string rec = "A\u00feB1\u00fdB2\u00fcB3\u00feC";

    [Fact]
    public void DynamicArrayFunctionsWorkAtEachLevel()
    {
        Assert.Equal("B2\u00fcB3", fu.extract(rec, 2, 2));
        Assert.Equal("B3", fu.extract(rec, 2, 2, 2));
        Assert.Equal("A\u00feX\u00feC", fu.replace(rec, 2, "X"));
        Assert.Equal("A\u00feB1\u00fdB2\u00fcX\u00feC", fu.replace(rec, 2, 2, 2, "X"));
        Assert.Equal("A\u00feX\u00feB1\u00fdB2\u00fcB3\u00feC", fu.insert(rec, 2, "X"));
        // Deleting value 2 of attribute 2 removes its subvalues too.
        Assert.Equal("A\u00feB1\u00feC", fu.delete(rec, 2, 2));
        // The second "!!" piece runs to the end of the text, "¡¡" included, so only its first
        // three characters are compared.
        Assert.Equal("097", fu.field("!!097\u00a1\u00a1", "!!", 2).Substring(0, 3));
        // An empty string counts as no pieces, though splitting it would give one.
        Assert.Equal(0, fu.dcount("", " "));
        Assert.Equal(3, fu.dcount("ID NAME X", " "));
    }

    [Fact]
    public void NumbersOrdersAndConversions()
    {
        Assert.Equal(97, fu.toInteger("097"));
        Assert.Equal(2, fu.toInteger("MD2"));
        Assert.Equal(0, fu.toInteger(""));
        Assert.Equal("12", fu.toNumeric("R12"));
        // saca_orden keeps the "¡¡" marker and saca_resultado starts right after it.
        Assert.Equal("!!OK\u00a1\u00a1", fu.saca_orden("!!OK\u00a1\u00a1data"));
        Assert.Equal("data", fu.saca_resultado("!!OK\u00a1\u00a1data"));
        Assert.Equal("25/12/2026", fu.oconv(fu.iconv("25/12/2026", "D4/"), "D4/"));
        Assert.Equal("01:02:03PM", fu.oconv(fu.iconv("01:02:03PM", "MTHS"), "MTHS"));
    }
}
