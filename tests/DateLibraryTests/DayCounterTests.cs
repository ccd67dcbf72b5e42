/*
 * Checks each day counter's year fraction against a ratio worked by hand, to 12 decimal places.
 * The actual counters divide the day count by their year length, and the two Actual/Actual
 * counters are checked across whole years, stubs and leap years.
 */
using System;
using Galtafen.Business;
using Galtafen.Business.DayCounters;
using Xunit;

public class DayCounterTests
{
    static DateTime D(int y, int m, int d) => new DateTime(y, m, d);

    [Fact]
    public void ActualCountersDivideActualDaysByTheirYear()
    {
        Assert.Equal(181 / 360.0, Actual360.Instance.YearFraction(D(2026, 1, 1), D(2026, 7, 1)), 12);
        Assert.Equal(366 / 365.0, Actual365.Instance.YearFraction(D(2024, 1, 1), D(2025, 1, 1)), 12);
    }

    [Fact]
    public void ActualActualAfbCountsWholeYearsBackThenTheStub()
    {
        IDayCounter afb = ActualActualAFB.Instance;
        // Eighteen months give one whole year plus a 184-day stub, and the stub is divided by 365.
        Assert.Equal(1 + 184 / 365.0, afb.YearFraction(D(2003, 7, 1), D(2005, 1, 1)), 12);
        // The stub holds 29 February, so it is divided by 366.
        Assert.Equal(182 / 366.0, afb.YearFraction(D(2004, 1, 1), D(2004, 7, 1)), 12);
        Assert.Equal(2.0, afb.YearFraction(D(2002, 3, 1), D(2004, 3, 1)), 12);
    }

    [Fact]
    public void ActualActualIsdaSplitsAtTheYearTurn()
    {
        IDayCounter isda = ActualActualISDA.Instance;
        // The span is split at the year turn into 184 days of a 365-day year and 182 days of a
        // 366-day year.
        Assert.Equal(184 / 365.0 + 182 / 366.0, isda.YearFraction(D(2003, 7, 1), D(2004, 7, 1)), 12);
        Assert.Equal(31 / 366.0, isda.YearFraction(D(2024, 1, 1), D(2024, 2, 1)), 12);
    }
}
