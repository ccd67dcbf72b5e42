using System;
using System.Globalization;

namespace Galtafen.Business
{
    /// <summary>
    /// Base of the calendars whose movable feasts follow Western (Gregorian) Easter. The market's
    /// rule gets the day of month, the month, the year, the day of week, the day of year (dd) and
    /// the day of year of that year's Easter Monday (em).
    /// </summary>
    public abstract class WesternCalendarBase : CalendarBase
    {
        protected WesternCalendarBase(string name, CultureInfo culture)
            : base(name, culture, culture.Calendar)
        { }

        public override bool IsBusinessDay(DateTime date)
        {
            return IsBusinessDay(
                date.Day,
                (Month)date.Month,
                date.Year,
                date.DayOfWeek,
                date.DayOfYear,
                EasterMonday(date.Year));
        }

        protected abstract bool IsBusinessDay(
            int d,
            Month m,
            int y,
            DayOfWeek w,
            int dd,
            int em);

        /// <summary>
        /// Day of year of Easter Monday, from the anonymous Gregorian computus.
        /// </summary>
        private static int EasterMonday(int y)
        {
            int a = y % 19, b = y / 100, c = y % 100;
            int h = (19 * a + b - b / 4 - (b - (b + 8) / 25 + 1) / 3 + 15) % 30;
            int l = (32 + 2 * (b % 4) + 2 * (c / 4) - h - c % 4) % 7;
            int n = h + l - 7 * ((a + 11 * h + 22 * l) / 451) + 114;
            return new DateTime(y, n / 31, n % 31 + 1).DayOfYear + 1;
        }
    }
}
