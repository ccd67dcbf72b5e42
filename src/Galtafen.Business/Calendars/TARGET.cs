/*
 * Decides whether a day is a TARGET business day by rejecting Saturdays, Sundays and a fixed set
 * of holidays, several of which only count from a cutoff year onward and one of which, 31
 * December, only in three listed years. The base class supplies the split-up date values to the
 * protected override, and callers are meant to share the single Instance rather than build new
 * objects.
 */
using System;
using System.Globalization;
using Galtafen.Business;
using Galtafen.Utilities;
using System.Runtime.InteropServices;

namespace Galtafen.Business.Calendars
{
    /// <summary>
    /// Euro zone calendar.
    /// </summary>
    [ComVisibleAttribute(true)]
    [RcsId("$Id: TARGET.cs,v 1.5 2002/08/30 18:21:10 galtafen Exp $")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [FactoryItem("TARGET")]
    [FactoryItem("EUR")]
    [FactoryItem("Euro")]
    public sealed class TARGET : WesternCalendarBase, IBusinessCalendar
    {
        #region Constructors

        /// <summary>
        /// The attribute only warns .NET callers; the public parameterless form is still what COM
        /// activation can call, since the class is marked ComVisible.
        /// </summary>
        [Obsolete("Use TARGET.Instance in .NET applications.")]
        public TARGET()
            : base("TARGET", CultureInfo.InvariantCulture)
        { }

        #endregion

        #region Singleton Instance

        /// <summary>
        /// Built once during type initialization through the obsolete constructor, with the
        /// invariant culture.
        /// </summary>
        public static readonly IBusinessCalendar Instance = new TARGET();

        #endregion

        #region IBusinessCalendar Members

        /// <summary>
        /// isHoliday is computed even for weekend days; that does no harm because the final
        /// expression rejects weekends anyway.
        /// </summary>
        protected override bool IsBusinessDay(
            int d,
            Month m,
            int y,
            DayOfWeek w,
            int dd,
            int em)
        {
            // holidays
            bool isHoliday =
                (// New Year’s Day
                (d == 1) && (m == Month.January) ||
                // Good Friday
                (dd == em - 3) && (y >= 2000) ||
                // Easter Monday
                (dd == em) && (y >= 2000) ||
                // Labour Day
                (d == 1) && (m == Month.May) && (y >= 2000) ||
                // Christmas
                (d == 25) && (m == Month.December) ||
                // Day of Goodwill
                (d == 26) && (m == Month.December) && (y >= 2000) ||
                // New Year's holiday in 1998, 1999 and 2001
                (d == 31) && (m == Month.December) &&
                ((y == 1999) || (y == 1998) || (y == 2001)));

            // Both tests must pass, so a holiday falling on a Saturday is rejected by the weekend
            // test and a weekday holiday by isHoliday.
            return
                // weekends
                (w != DayOfWeek.Saturday && w != DayOfWeek.Sunday) &&
                // holidays
                !isHoliday;
        }

        #endregion
    }
}
