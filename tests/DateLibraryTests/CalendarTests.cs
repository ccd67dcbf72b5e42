/*
 * Checks the market calendars' business-day rules and the ways calendars are joined. MarketRules
 * looks a calendar up by name and compares its answer with the row's flag, but expects false on
 * every weekend day whatever the flag says. The remaining tests cover JointCalendar's two joining
 * rules, its generated name and culture, Create over a list of calendars, and the exceptions and
 * messages of bad joins.
 */
using System;
using Galtafen.Business;
using Galtafen.Business.Calendars;
using Xunit;

public class CalendarTests
{
    /// <summary>
    /// Any name other than the first four listed, "Zurich" included, falls through to the Zurich
    /// calendar.
    /// </summary>
    static IBusinessCalendar Get(string name) => name switch
    {
        "TARGET" => TARGET.Instance,
        "Toronto" => Toronto.Instance,
        "Warsaw" => Warsaw.Instance,
        "Wellington" => Wellington.Instance,
        _ => Zurich.Instance,
    };

    [Theory]
    // fixed holidays, Easter-based holidays, weekends and ordinary days
    [InlineData("TARGET", "2026-01-01", false)]
    [InlineData("TARGET", "2026-04-03", false)]   // Good Friday
    [InlineData("TARGET", "2026-04-06", false)]   // Easter Monday
    [InlineData("TARGET", "2026-05-01", false)]
    [InlineData("TARGET", "2026-12-26", true)]    // a Saturday
    [InlineData("TARGET", "2026-12-28", true)]    // nothing moves
    [InlineData("TARGET", "2026-04-07", true)]
    [InlineData("TARGET", "1999-04-02", true)]    // Good Friday before 2000
    [InlineData("TARGET", "1999-12-31", false)]
    [InlineData("Toronto", "2023-01-02", false)]  // New Year's Day on a Sunday, moved
    [InlineData("Toronto", "2026-05-18", false)]  // Victoria Day
    [InlineData("Toronto", "2026-10-12", false)]  // Thanksgiving
    [InlineData("Toronto", "2021-12-27", false)]  // Christmas on a Saturday, moved
    [InlineData("Toronto", "2021-12-28", false)]  // Boxing Day, moved
    [InlineData("Toronto", "2026-04-03", false)]
    [InlineData("Toronto", "2026-05-25", true)]
    [InlineData("Warsaw", "2026-06-04", false)]   // Corpus Christi
    [InlineData("Warsaw", "2026-04-06", false)]
    [InlineData("Warsaw", "2026-04-03", true)]    // Good Friday is worked
    [InlineData("Warsaw", "2027-05-03", false)]
    [InlineData("Warsaw", "2026-11-11", false)]
    [InlineData("Warsaw", "2026-10-23", true)]    // no holiday on 23 October
    [InlineData("Wellington", "2022-01-03", false)] // New Year's Day on a Saturday, moved
    [InlineData("Wellington", "2022-01-04", false)]
    [InlineData("Wellington", "2026-01-19", false)] // Anniversary Day
    [InlineData("Wellington", "2026-02-06", false)]
    [InlineData("Wellington", "2026-10-26", false)] // Labour Day
    [InlineData("Wellington", "2026-10-19", true)]
    [InlineData("Zurich", "2026-01-02", false)]
    [InlineData("Zurich", "2026-05-14", false)]   // Ascension
    [InlineData("Zurich", "2026-05-25", false)]   // Whit Monday
    [InlineData("Zurich", "2025-08-01", false)]
    [InlineData("Zurich", "2026-08-01", true)]    // a Saturday
    [InlineData("Zurich", "2026-05-15", true)]
    public void MarketRules(string market, string date, bool business)
    {
        DateTime day = DateTime.Parse(date);
        // The expected value is the row's flag only on weekdays, so a row marked true on a
        // Saturday, such as the Zurich one, still expects a non-business day.
        Assert.Equal(business && day.DayOfWeek != DayOfWeek.Saturday && day.DayOfWeek != DayOfWeek.Sunday,
            Get(market).IsBusinessDay(day));
    }

    [Fact]
    public void JointCalendarJoinsHolidaysOrBusinessDays()
    {
        // Ascension is a Zurich holiday, which makes it a test of how the two calendars' answers
        // are combined.
        DateTime ascension = new DateTime(2026, 5, 14);
        var holidays = new JointCalendar(TARGET.Instance, Zurich.Instance);
        var business = new JointCalendar(TARGET.Instance, Zurich.Instance, "either", JointCalendar.Rule.BusinessDays);
        // Under the default Holidays rule a holiday in either calendar closes the day. Under
        // Rule.BusinessDays the joint calendar is open when either one is, so Ascension is open,
        // while a day that both calendars close stays closed.
        Assert.False(holidays.IsBusinessDay(ascension));
        Assert.True(business.IsBusinessDay(ascension));
        Assert.False(business.IsBusinessDay(new DateTime(2026, 12, 25)));
        // With no name given, the text is built from both calendars' names and the rule, and the
        // culture is taken from the first calendar.
        Assert.Equal("TARGET and Zurich joined by Holidays", holidays.ToString());
        Assert.Same(TARGET.Instance.Culture, holidays.Culture);
    }

    [Fact]
    public void CreateFoldsFromTheRight()
    {
        // A single calendar is returned as it is, and the name passed in is not applied to it.
        Assert.Same(Warsaw.Instance, JointCalendar.Create(new[] { Warsaw.Instance }, "ignored"));
        // The three calendars are joined under the given name and the first calendar's culture. A
        // holiday of any one of them, Corpus Christi in Warsaw or Ascension in Zurich, closes the
        // day.
        IBusinessCalendar all = JointCalendar.Create(new[] { TARGET.Instance, Zurich.Instance, Warsaw.Instance }, "all");
        Assert.Equal("all", all.ToString());
        Assert.Same(TARGET.Instance.Culture, all.Culture);
        Assert.False(all.IsBusinessDay(new DateTime(2026, 6, 4)));
        Assert.False(all.IsBusinessDay(new DateTime(2026, 5, 14)));
        Assert.True(all.IsBusinessDay(new DateTime(2026, 6, 5)));
    }

    [Fact]
    public void JoiningErrorsCarryTheirMessages()
    {
        // StartsWith is used because ArgumentException appends the parameter name to its message.
        var none = Assert.Throws<ArgumentException>(() => JointCalendar.Create(new IBusinessCalendar[0], "x"));
        Assert.StartsWith("At least one calendar is needed.", none.Message);
        Assert.Equal("calendars", none.ParamName);
        // A null partner raises NullReferenceException, and its message is checked exactly.
        var missing = Assert.Throws<NullReferenceException>(() => new JointCalendar(TARGET.Instance, null, "x"));
        Assert.Equal("The calendar to join with is null.", missing.Message);
    }
}
