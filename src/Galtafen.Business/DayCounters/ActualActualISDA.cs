/*
 * Computes an Actual/Actual (ISDA) year fraction by splitting the span at calendar-year
 * boundaries: days in the start year over that year's length, days in the end year over its
 * length, plus one for each full year in between.
 */
using System;
using Galtafen.Business;

using Galtafen.Utilities;
using System.Runtime.InteropServices;

namespace Galtafen.Business.DayCounters
{
    /// <summary>
    /// Actual/Actual day counter (ISDA variant)
    /// </summary>
    [ComVisibleAttribute(true)]
    [RcsId("$Id: $")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [FactoryItem("actacth")]
    [FactoryItem("act/act(h)")]
    [FactoryItem("act/act (ISDA)")]
    public sealed class ActualActualISDA : DayCounterBase, IDayCounter
    {
        public static readonly ActualActualISDA Instance =
            new ActualActualISDA();

        [Obsolete("Use the static Instance member in .NET applications.")]
        public ActualActualISDA()
            : this("act/act (ISDA)")
        { }

        internal ActualActualISDA(string name)
            : base(name)
        { }

        #region Overrides

        protected override double YearFractionImpl(
			DateTime startDate,
			DateTime endDate,
			DateTime refPeriodStart,
			DateTime refPeriodEnd)
        {
            int sy = startDate.Year;
            int ey = endDate.Year;

            double year1Length =
                DateTime.IsLeapYear(sy) ? 366 : 365;

            double year2Length =
                DateTime.IsLeapYear(ey) ? 366 : 365;

            // The -1 keeps same-year spans correct: the start term runs to the next 1 January and
            // the end term starts from this year's 1 January, which together overlap by one whole
            // year.
            double dib =
                ey - sy - 1;

            // Stub from startDate up to the next 1 January, scaled by the start year's length.
            dib += ActualDays(
                startDate,
                new DateTime(sy + 1, 1, 1)) / year1Length;
            // Stub from 1 January of the end year to endDate; the reference-period arguments play
            // no part here.
            dib += ActualDays(
				new DateTime(ey, 1, 1),
				endDate) / year2Length;

            return dib;
        }
        #endregion
    }
}
