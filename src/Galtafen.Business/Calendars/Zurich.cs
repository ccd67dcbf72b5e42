using System;
using System.Globalization;
using Galtafen.Business;
using Galtafen.Utilities;
using System.Runtime.InteropServices;

namespace Galtafen.Business.Calendars
{
    /// <summary>
    /// Holiday calendar for the SWX Swiss Exchange.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [RcsId("$Id: Zurich.cs,v 1.5 2002/08/30 18:21:10 galtafen Exp $")]
    [FactoryItem("Zurich")]
    [FactoryItem("ZUR")]
    public sealed class Zurich : WesternCalendarBase, IBusinessCalendar
    {
        #region Constructors

        /// <summary>
        /// Public and parameterless for COM creation, and registered under both Zurich and ZUR.
        /// .NET code should use Instance.
        /// </summary>
        [Obsolete("Use Zurich.Instance in .NET applications.")]
        public Zurich()
            : base("Zurich", CultureInfo.CreateSpecificCulture("fr-CH"))
        { }

        #endregion

        #region Singleton

        public static readonly IBusinessCalendar Instance =
            new Zurich();

        #endregion

        #region IBusinessCalendar Members

        /// <summary>
        /// Movable holidays are offsets from em, where dd == em is Easter Monday. em - 3 is Good
        /// Friday, em + 38 the Thursday 39 days after Easter Sunday, and em + 49 the Monday 50 days
        /// after. A fixed date that falls on a weekend gets no substitute.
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
            // Berchtoldstag
            // Good Friday
            // Easter Monday
            // Ascension Thursday
            // Whit Monday
            // First of May
            // Swiss National Day
            // Christmas
            // St. Stephen's Day
            return
                // weekends
                !((w == DayOfWeek.Saturday || w == DayOfWeek.Sunday)
                  ||
                  // New Year's Day
                  ((d == 1) && (m == Month.January))
                  ||
                  // Berchtoldstag
                  ((d == 2) && (m == Month.January))
                  ||
                  // Good Friday
                  (dd == em - 3)
                  ||
                  // Easter Monday
                  (dd == em)
                  ||
                  // Ascension Thursday
                  (dd == em + 38)
                  ||
                  // Whit Monday
                  (dd == em + 49)
                  ||
                  // First of May
                  ((d == 1) && (m == Month.May))
                  ||
                  // Swiss National Day
                  ((d == 1) && (m == Month.August))
                  ||
                  // Christmas
                  ((d == 25) && (m == Month.December))
                  ||
                  // St. Stephen's Day
                  ((d == 26) && (m == Month.December))
                 );
        }

        #endregion
    }
}
