using System;
using System.Globalization;
using Galtafen.Business;
using Galtafen.Utilities;
using System.Runtime.InteropServices;

namespace Galtafen.Business.Calendars
{
    /// <summary>
    /// Holiday calendar for the TSE.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [RcsId("$Id: Toronto.cs,v 1.5 2002/08/30 18:21:10 galtafen Exp $")]
    [FactoryItem("Toronto")]
    public sealed class Toronto : WesternCalendarBase, IBusinessCalendar
    {
        #region Constructors

        /// <summary>
        /// COM clients create the calendar through this public parameterless constructor. .NET code
        /// should share Instance, since every instance built here has the same name and en-CA
        /// culture.
        /// </summary>
        [Obsolete("Use Toronto.Instance in .NET applications.")]
        public Toronto()
            : base("Toronto", CultureInfo.CreateSpecificCulture("en-CA"))
        { }

        #endregion

        #region Singleton

        /// <summary>
        /// One shared instance, typed as IBusinessCalendar, serves all .NET callers.
        /// </summary>
        public static readonly IBusinessCalendar Instance = new Toronto();

        #endregion

        #region IBusinessCalendar Members

        /// <summary>
        /// A day is a business day only if every clause holds. Weekends are rejected first, so a
        /// moved holiday needs only its Monday or Tuesday test. A Sunday 1 January is observed on
        /// Monday the 2nd, a Saturday one on Monday the 3rd. Christmas on a Saturday frees Monday
        /// 27 and Tuesday 28; on a Sunday, Monday 26 and Tuesday 27. Victoria Day is the Monday
        /// from 18 to 24 May.
        /// </summary>
        protected override bool IsBusinessDay(
            int d,
            Month m,
            int y,
            DayOfWeek w,
            int dd,
            int em)
        {
            // New Year's Day (possibly moved to Monday)
            // Good Friday
            // Easter Monday
            // Victoria Day (Monday before May 25th)
            // Canada Day (possibly moved to Monday)
            // Civic Holiday (1st Monday of August)
            // Labour Day (1st Monday of September)
            // Thanksgiving Day (2nd (?) Monday of October)
            // Remembrance Day (possibly moved to Monday)
            // Christmas (possibly moved to Monday or Tuesday)
            // Boxing Day (possibly moved to Monday or Tuesday)
            return
                // weekends
                (w != DayOfWeek.Saturday && w != DayOfWeek.Sunday)
                &&
                // New Year's Day (possibly moved to Monday)
                (!((d == 1 || ((d == 2 || d == 3) && w == DayOfWeek.Monday)) && m == Month.January))
                &&
                // Good Friday and Easter Monday
                (dd != em - 3 && dd != em)
                &&
                // Victoria Day (Monday before May 25th)
                (!((d > 17 && d <= 24 && w == DayOfWeek.Monday) && m == Month.May))
                &&
                // Canada Day (possibly moved to Monday)
                (!((d == 1 || ((d == 2 || d == 3) && w == DayOfWeek.Monday)) && m == Month.July))
                &&
                // Civic Holiday (1st Monday of August)
                (!((d <= 7 && w == DayOfWeek.Monday) && m == Month.August))
                &&
                // Labour Day (1st Monday of September)
                (!((d <= 7 && w == DayOfWeek.Monday) && m == Month.September))
                &&
                // Thanksgiving Day (2nd Monday of October)
                (!((d > 7 && d <= 14 && w == DayOfWeek.Monday) && m == Month.October))
                &&
                // Remembrance Day (possibly moved to Monday)
                (!(((d == 11 || (d == 12 && w == DayOfWeek.Monday)) && m == Month.November)))
                &&
                // Christmas (possibly moved to Monday or Tuesday)
                (!(((d == 25 || (d == 27 && (w == DayOfWeek.Monday || w == DayOfWeek.Tuesday)))
                    && m == Month.December)))
                &&
                // Boxing Day (possibly moved to Monday or Tuesday)
                (!(((d == 26 || (d == 28 && (w == DayOfWeek.Monday || w == DayOfWeek.Tuesday)))
                    && m == Month.December)));
        }

        #endregion
    }
}
