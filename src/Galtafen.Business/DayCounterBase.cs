using System;

namespace Galtafen.Business
{
    /// <summary>
    /// Base of the day counters. A counter built with a convention and a year length divides the
    /// actual days by that length; one built with its name alone overrides YearFractionImpl.
    /// </summary>
    public abstract class DayCounterBase : IDayCounter
    {
        public enum Convention
        {
            Actual
        }

        private readonly string name;
        private readonly Convention? convention;
        private readonly int days;

        protected DayCounterBase(string name, Convention convention, int days)
        {
            this.name = name;
            this.convention = convention;
            this.days = days;
        }

        protected DayCounterBase(string name)
        {
            this.name = name;
        }

        public double YearFraction(DateTime startDate, DateTime endDate)
        {
            return YearFractionImpl(startDate, endDate, startDate, endDate);
        }

        protected virtual double YearFractionImpl(
            DateTime startDate,
            DateTime endDate,
            DateTime refPeriodStart,
            DateTime refPeriodEnd)
        {
            switch (convention)
            {
                case Convention.Actual:
                    return ActualDays(startDate, endDate) / days;
                default:
                    throw new NotSupportedException(name);
            }
        }

        protected static double ActualDays(DateTime startDate, DateTime endDate)
        {
            return (endDate - startDate).Days;
        }

        public override string ToString()
        {
            return name;
        }
    }
}
