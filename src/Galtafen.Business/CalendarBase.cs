/*
 * Holds a calendar's display name, culture and System.Globalization calendar, each set once by a
 * derived class's constructor, and leaves the business-day rule abstract for each market to
 * supply. ToString returns the stored name, so the name is what a calendar prints as when it is
 * shown or joined.
 */
using System;
using System.Globalization;

namespace Galtafen.Business
{
    /// <summary>
    /// Base of the business calendars; its text is its name.
    /// </summary>
    public abstract class CalendarBase : IBusinessCalendar
    {
        private readonly string name;
        private readonly CultureInfo culture;
        private readonly Calendar calendar;

        protected CalendarBase(string name, CultureInfo culture, Calendar calendar)
        {
            this.name = name;
            this.culture = culture;
            this.calendar = calendar;
        }

        public abstract bool IsBusinessDay(DateTime date);

        public CultureInfo Culture
        {
            get { return culture; }
        }

        public Calendar Calendar
        {
            get { return calendar; }
        }

        public override string ToString()
        {
            return name;
        }
    }
}
