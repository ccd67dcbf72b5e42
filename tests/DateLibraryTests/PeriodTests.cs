/*
 * Checks Period parsing and its text form, the messages of bad input, Frequency as the number of
 * periods in a year, and adding or subtracting a period to a DateTime.
 */
using System;
using Galtafen.Business;
using Xunit;

public class PeriodTests
{
    [Theory]
    [InlineData("6m", 6, TimeUnit.Months, "6m")]
    [InlineData(" 2W ", 2, TimeUnit.Weeks, "2w")]
    [InlineData("-2w", -2, TimeUnit.Weeks, "-2w")]
    [InlineData("10d", 10, TimeUnit.Days, "10d")]
    [InlineData("1Y", 1, TimeUnit.Years, "1y")]
    public void ParseAndText(string text, int length, TimeUnit units, string back)
    {
        // Parsing trims spaces and accepts either letter case, and ToString writes the unit as its
        // lower-case first letter, so " 2W " comes back as "2w".
        Period p = Period.Parse(text);
        Assert.Equal(length, p.Length);
        Assert.Equal(units, p.Units);
        Assert.Equal(back, p.ToString());
    }

    [Theory]
    [InlineData("m", "A period needs a length and a unit, such as 3m.")]
    [InlineData("m3", "A period must end in its unit: d, w, m or y.")]
    [InlineData("12", "A period must end in its unit: d, w, m or y.")]
    public void ParseErrors(string text, string message)
    {
        var e = Assert.Throws<ArgumentException>(() => Period.Parse(text));
        // StartsWith is used because ArgumentException may append a parameter name to its message.
        Assert.StartsWith(message, e.Message);
    }

    [Fact]
    public void FrequencyOnlyForDivisorsOfAYear()
    {
        // Frequency is twelve divided by the months, so 3 months give 4, and 12 months or one year
        // give 1. Five months, two years and seven days all throw.
        Assert.Equal(4, new Period(3, TimeUnit.Months).Frequency);
        Assert.Equal(1, new Period(12, TimeUnit.Months).Frequency);
        Assert.Equal(1, new Period(1, TimeUnit.Years).Frequency);
        foreach (var p in new[] { new Period(5, TimeUnit.Months), new Period(2, TimeUnit.Years), new Period(7, TimeUnit.Days) })
        {
            var e = Assert.Throws<InvalidOperationException>(() => p.Frequency);
            Assert.Equal("Only periods of months that divide 12, or of one year, have a frequency.", e.Message);
        }
    }

    [Fact]
    public void DateArithmetic()
    {
        // Month steps clamp to the last day of the target month, so a 31st plus one month lands on
        // the 29th of a leap February.
        Assert.Equal(new DateTime(2024, 2, 29), new DateTime(2024, 1, 31) + Period.Parse("1m"));
        Assert.Equal(new DateTime(2023, 2, 28), new DateTime(2023, 3, 31) - Period.Parse("1m"));
        Assert.Equal(new DateTime(2026, 1, 15), new DateTime(2026, 1, 1) + Period.Parse("2w"));
        Assert.Equal(new DateTime(2025, 12, 29), new DateTime(2026, 1, 1) - Period.Parse("3d"));
        // Three years from a leap day land on the 28th, since the target year has no 29 February.
        Assert.Equal(new DateTime(2027, 2, 28), new DateTime(2024, 2, 29) + Period.Parse("3y"));
        // An undefined unit value throws only when the period is applied to a date.
        var e = Assert.Throws<ArgumentOutOfRangeException>(() => DateTime.Today + new Period(1, (TimeUnit)9));
        Assert.StartsWith("Unknown time unit.", e.Message);
    }
}
