/*
 * Exercises the complex-number type and its sum aggregate, checking the text form, the pairing of
 * null parts and the merging of partial sums.
 */
using System;
using System.Data.SqlTypes;
using Xunit;

public class ComplexTests
{
    [Fact]
    public void TextFormRoundTripsAndRejectsBadStrings()
    {
        // The text form is the real part, a colon, then the imaginary part followed by i.
        Assert.Equal("1.5:-2i", ComplexNumber.Parse("1.5:-2i").ToString());
        Assert.True(ComplexNumber.Parse("Null").IsNull);
        Assert.Equal("bad format", Assert.Throws<ApplicationException>(() => ComplexNumber.Parse("1+2i")).Message);
    }

    [Fact]
    public void ChangesKeepBothPartsNullOrBothSet()
    {
        var c = ComplexNumber.Parse("1:2i");
        Assert.Throws<ApplicationException>(() => c.SetValue(3, SqlDouble.Null));
        Assert.True(c.Equals(new SqlString("1:2i")));
        Assert.False(c.Equals(new SqlString("2:1i")));
        // Nulling one part is expected to null the other as well.
        c.realpart = SqlDouble.Null;
        Assert.True(c.imagpart.IsNull);
        c.SetValue(3, 4);
        c.SetNull();
        Assert.True(c.IsNull);
        Assert.False(c.Equals(ComplexNumber.Null));
    }

    [Fact]
    public void SumSkipsNullsAndMergesPartialSums()
    {
        ComplexSum first = new ComplexSum(), second = new ComplexSum();
        first.Init();
        second.Init();
        first.Accumulate(ComplexNumber.Parse("1:2i"));
        first.Accumulate(ComplexNumber.Null);
        second.Accumulate(ComplexNumber.Parse("3:-4.5i"));
        first.Merge(second);
        // The null value is skipped, so the parts add as 1 + 3 = 4 and 2 - 4.5 = -2.5.
        Assert.Equal("4:-2.5i", first.Terminate().ToString());
    }
}
