/*
 * Checks the conversions and temperature procedures against hand-worked values, comparing doubles
 * to nine decimal places.
 */
using System.Data.SqlTypes;
using MetricFunctions;
using Xunit;

public class MetricTests
{
    [Fact]
    public void TemperaturesConvertBothWays()
    {
        // 212 becomes (212 - 32) / 9 * 5 = 100 in both the double and the decimal form.
        Assert.Equal(100, MetricConverter.FahrenheitToCentigrade(212).Value);
        Assert.Equal(100m, MetricConverter.FahrenheitToCentigradeDec(212).Value);
        Assert.True(MetricConverter.FahrenheitToCentigrade(SqlDouble.Null).IsNull);
        Assert.Equal(212, MetricConverter.CentigradeToFahrenheit(100).Value);
    }

    [Fact]
    public void DistanceAndWeightConvertThereAndBack()
    {
        // 10 * 1.609347 = 16.09347, and dividing by the same constant gives back 10.
        Assert.Equal(16.09347, MetricConverter.MilesToKilometers(10).Value, 9);
        Assert.Equal(10, MetricConverter.KilometersToMiles(MetricConverter.MilesToKilometers(10)).Value, 9);
        Assert.Equal(4.535924, MetricConverter.PoundsToKilograms(10).Value, 9);
        Assert.Equal(10, MetricConverter.KilogramsToPounds(MetricConverter.PoundsToKilograms(10)).Value, 9);
    }

    [Fact]
    public void ProceduresAddInFahrenheitAndConvertTheSum()
    {
        SqlDouble temp = 50, f = SqlDouble.Null, c = SqlDouble.Null;
        // The ref argument is expected to come back holding 50 + 18 = 68.
        MetricProcs.AddToTemp(ref temp, 18);
        Assert.Equal(68, temp.Value);
        MetricProcs.AddAndReturnBoth(50, 18, ref f, ref c);
        // The sum 68 is expected in Fahrenheit, along with its centigrade form (68 - 32) / 9 * 5 =
        // 20.
        Assert.Equal((68.0, 20.0), (f.Value, c.Value));
        MetricProcs.AddAndReturnBothOut(50, 18, out f, out c);
        Assert.Equal((68.0, 20.0), (f.Value, c.Value));
    }
}

public class TempFunctionsTests
{
    [Fact]
    public void AddAndSubtractConvertOnlyWhenAsked()
    {
        // 200 + 12 = 212 is expected as 100 with the flag set, and unchanged without it.
        Assert.Equal(100, TempFunctions.AddTemp(200, 12, true));
        Assert.Equal(212, TempFunctions.AddTemp(200, 12, false));
        Assert.Equal(0, TempFunctions.SubtractTemp(50, 50, true));
        Assert.Equal(212, TempFunctions.SubtractTemp(250, 38, false));
    }
}
