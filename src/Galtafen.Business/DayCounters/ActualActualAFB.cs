/*
 * Computes an Actual/Actual year fraction by counting whole years back from the end date, then
 * dividing the leftover stub by 365, or by 366 when a 29 February falls inside the stub.
 */
using System;
using Galtafen.Business;

using Galtafen.Utilities;
using System.Runtime.InteropServices;

namespace Galtafen.Business.DayCounters
{
    /// <summary>
    /// Actual/Actual day counter (AFB variant).
    /// </summary>
    [ComVisibleAttribute(true)]
    [RcsId("$Id: $")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [FactoryItem("actacte")]
    [FactoryItem("act/act (Euro)")]
    [FactoryItem("act/act(e)")]
    public sealed class ActualActualAFB : DayCounterBase, IDayCounter
    {
        public static readonly ActualActualAFB Instance =
            new ActualActualAFB();

        [Obsolete("Use the static Instance member in .NET applications.")]
        public ActualActualAFB()
            : this("act/act (Euro)")
        { }

        internal ActualActualAFB(string name)
            : base(name)
        { }

        #region Overrides

        protected override double YearFractionImpl(
			DateTime startDate,
			DateTime endDate,
			DateTime refPeriodStart,
			DateTime refPeriodEnd)
        {
            // d2 moves backwards one accepted year at a time and ends up as the start of the final
            // stub.
            DateTime d2 = endDate;
            DateTime temp = endDate;
            double i = 0.0;
            while (temp > startDate)
            {
                // Each step goes back from d2, the last accepted date, and a step that falls
                // before startDate is simply not accepted, which ends the loop.
                temp = d2.AddYears(-1);
                // Stepping back from 28 February of year N+1 into leap year N lands on 29 February
                // instead.
                if (temp.Day == 28 && temp.Month == 2 && DateTime.IsLeapYear(temp.Year))
                {
                    temp = temp.AddDays(1.0);
                }
                if (temp >= startDate)
                {
                    ++i;
                    d2 = temp;
                }
            }
            // Year d2 is checked first, otherwise the start year; a 29 February counts only if
            // startDate is on or before it and d2 is after it.
            double den = 365;
            if (DateTime.IsLeapYear(d2.Year))
            {
                temp = new DateTime(d2.Year, 2, 29);
                if (d2 > temp && startDate <= temp)
                {
                    ++den;
                }
            }
            else if (DateTime.IsLeapYear(startDate.Year))
            {
                temp = new DateTime(startDate.Year, 2, 29);
                if (d2 > temp && startDate <= temp)
                {
                    ++den;
                }
            }

            // With an end date exactly two years after the start, i is 2 and d2 equals startDate.
            return (i + ActualDays(startDate, d2) / den);
        }
        #endregion
    }
}
