using System;
using System.Globalization;
using Galtafen.Business;
using Galtafen.Utilities;
using System.Runtime.InteropServices;

namespace Galtafen.Business.Calendars
{
    /// <summary>
    /// Holiday calendar for the Wellington.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [RcsId("$Id: Wellington.cs,v 1.5 2002/08/30 18:21:10 galtafen Exp $")]
    [FactoryItem("Wellington")]
    public sealed class Wellington : WesternCalendarBase, IBusinessCalendar
    {
        #region Constructors

        /// <summary>
        /// Kept public and parameterless for COM creation. .NET callers should use Instance.
        /// </summary>
        [Obsolete("Use Wellington.Instance in .NET applications.")]
        public Wellington()
            : base("Wellington", CultureInfo.CreateSpecificCulture("en-NZ"))
        { }

        #endregion

        #region Singleton

        public static readonly IBusinessCalendar Instance = new Wellington();

        #endregion

        #region IBusinessCalendar Members

        protected override bool IsBusinessDay(
            int d,
            Month m,
            int y,
            DayOfWeek w,
            int dd,
            int em)
        {
            // The substitutes rely on weekends being rejected first. If 1 January is a Saturday,
            // Monday 3 and Tuesday 4 are off; if it is a Sunday, Monday 2 and Tuesday 3. Christmas
            // and Boxing Day move the same way. Anniversary Day is the Monday from 19 to 25
            // January, at most three days from the 22nd. Labour Day is the Monday from 22 to 28
            // October. Waitangi and Anzac Day never move here.
            return !(
                // weekends
                (w == DayOfWeek.Saturday || w == DayOfWeek.Sunday)
                ||
                // New Year's Day
                ((((d == 1 || (d == 3 && (w == DayOfWeek.Monday || w == DayOfWeek.Tuesday))))
                    && m == Month.January))
                ||
                // day after the New Year's Day
                ((((d == 2 || (d == 4 && (w == DayOfWeek.Monday || w == DayOfWeek.Tuesday))))
                    && m == Month.January))
                ||
                // Anniversary Day (Monday nearest January 22)
                (((d >= 19 && d <= 25 && w == DayOfWeek.Monday) && m == Month.January))
                ||
                // Waitangi Day
                ((d == 6 && m == Month.February))
                ||
                // Good Friday
                (dd == em - 3)
                ||
                // Easter Monday
                (dd == em)
                ||
                // Anzac Day
                ((d == 25 && m == Month.April))
                ||
                // Queen's Birthday (first Monday in June)
                (((d <= 7 && w == DayOfWeek.Monday) && m == Month.June))
                ||
                // Labour Day (fourth Monday in October)
                (((d >= 22 && d <= 28 && w == DayOfWeek.Monday) && m == Month.October))
                ||
                // Christmas (possibly moved to Monday or Tuesday)
                ((((d == 25 || (d == 27 && (w == DayOfWeek.Monday || w == DayOfWeek.Tuesday))))
                    && m == Month.December))
                ||
                // Boxing Day (possibly moved to Monday or Tuesday)
                ((((d == 26 || (d == 28 && (w == DayOfWeek.Monday || w == DayOfWeek.Tuesday))))
                    && m == Month.December))
                );
        }

        #endregion
    }
}
