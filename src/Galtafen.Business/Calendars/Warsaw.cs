using System;
using System.Globalization;
using Galtafen.Business;
using Galtafen.Utilities;
using System.Runtime.InteropServices;

namespace Galtafen.Business.Calendars
{
    /// <summary>
    /// Holiday calendar for the Warsaw.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [RcsId("$Id: Warsaw.cs,v 1.5 2002/08/30 18:21:10 galtafen Exp $")]
    [FactoryItem("Warsaw")]
    public sealed class Warsaw : WesternCalendarBase, IBusinessCalendar
    {
        #region Constructors

        /// <summary>
        /// Public and parameterless for COM creation. .NET code should use the shared Instance.
        /// </summary>
        [Obsolete("Use Warsaw.Instance in .NET applications.")]
        public Warsaw()
            : base("Warsaw", CultureInfo.CreateSpecificCulture("pl-PL"))
        { }

        #endregion

        #region Singleton

        /// <summary>
        /// One shared instance serves all .NET callers.
        /// </summary>
        public static readonly IBusinessCalendar Instance =
            new Warsaw();

        #endregion

        #region IBusinessCalendar Members

        /// <summary>
        /// Each holiday is matched on its own date only, so one that falls on a weekend gives no
        /// substitute weekday. Movable feasts are day offsets from em, where dd == em is Easter
        /// Monday. em + 59 is the Thursday sixty days after Easter Sunday.
        /// </summary>
        protected override bool IsBusinessDay(
            int d,
            Month m,
            int y,
            DayOfWeek w,
            int dd,
            int em)
        {
            // New Year's Day
            // Easter Monday
            // Corpus Christi
            // May Day
            // Constitution Day
            // Assumption of the Blessed Virgin Mary
            // All Saints Day
            // Independence Day
            // Christmas
            // Second day of Christmas
            return !(
                // weekends
                (w == DayOfWeek.Saturday || w == DayOfWeek.Sunday)
                ||
                // New Year's Day
                ((d == 1) && (m == Month.January))
                ||
                // Easter Monday
                (dd == em)
                ||
                // Corpus Christi
                (dd == em + 59)
                ||
                // May Day
                ((d == 1) && (m == Month.May))
                ||
                // Constitution Day
                ((d == 3) && (m == Month.May))
                ||
                // Assumption of the Blessed Virgin Mary (Polish Army Day)
                ((d == 15) && (m == Month.August))
                ||
                // All Saints Day
                ((d == 1) && (m == Month.November))
                ||
                // Independence Day
                ((d == 11) && (m == Month.November))
                ||
                // Christmas
                ((d == 25) && (m == Month.December))
                ||
                // Christmas (second day)
                ((d == 26) && (m == Month.December))
                );
        }

        #endregion
    }
}
