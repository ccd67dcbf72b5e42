using System;
using Galtafen.Business.Resources;
using Galtafen.Utilities;
using System.Runtime.InteropServices;

namespace Galtafen.Business.Calendars
{
    /// <summary>
    /// Concrete calendar joining two calendars according to the choice made in the constructor.
    /// </summary>
    /// <remarks>
    /// Holidays for this calendar are the union of the holidays of the sub–calendar.
    /// The business days are either the union or the intersection of the business days, depending on the rule chosen.
    /// </remarks>
    [ComVisible(false)]
    [RcsId("$Id: $")]
    public sealed class JointCalendar : CalendarBase
    {
        #region Constructors

        /// <summary>
        /// The default name is built from both calendars and the Holidays rule through the
        /// CalJoinHol resource.
        /// </summary>
        public JointCalendar(
            IBusinessCalendar mainCalendar,
            IBusinessCalendar otherCalendar)
            : this(
            mainCalendar,
            otherCalendar,
            Strings.Format(null, "CalJoinHol", mainCalendar, Rule.Holidays, otherCalendar),
            Rule.Holidays)
        { }

        public JointCalendar(
            IBusinessCalendar mainCalendar,
            IBusinessCalendar otherCalendar,
            string name) : this(mainCalendar, otherCalendar, name, Rule.Holidays) { }

        /// <summary>
        /// Culture and calendar come from mainCalendar. A null mainCalendar therefore fails in the
        /// base call, before the check below runs.
        /// </summary>
        public JointCalendar(
            IBusinessCalendar mainCalendar,
            IBusinessCalendar otherCalendar,
            string name,
            Rule rule)
            : base(name, mainCalendar.Culture, mainCalendar.Calendar)
        {
            if (otherCalendar == null)
            {
                throw new System.NullReferenceException(Strings.Get(this.GetType(), "CalNullRef"));
            }
            this.mainCalendar = mainCalendar;
            this.otherCalendar = otherCalendar;
            // Any rule other than BusinessDays joins by holidays.
            this.combineBusinessDays = (rule == Rule.BusinessDays);
        }
        #endregion

        #region IBusinessCalendar Members

        /// <summary>
        /// Under the Holidays rule a day is a business day only when both calendars say so. Under
        /// BusinessDays it is one when either does, and the other calendar is not consulted once
        /// the main one answers true.
        /// </summary>
        public override bool IsBusinessDay(DateTime date)
        {
            bool mainIsBusinessDay = this.mainCalendar.IsBusinessDay(date);
            if (this.combineBusinessDays)
            {
                if (mainIsBusinessDay)
                {
                    return true;
                }
            }
            bool otherIsBusinessDay = otherCalendar.IsBusinessDay(date);
            if (mainIsBusinessDay && otherIsBusinessDay)
            {
                return true;
            }
            if (this.combineBusinessDays)
            {
                return otherIsBusinessDay;
            }
            return false;
        }

        #endregion

        #region Static constructors

        /// <summary>
        /// Joins calendars by holidays.
        /// </summary>
        /// <param name="calendars">
        /// One or more base calendars.
        /// </param>
        /// <param name="name">
        /// The name of the calendar.
        /// </param>
        public static IBusinessCalendar Create(
            IBusinessCalendar[] calendars,
            string name)
        {
            return Create(calendars, name, Rule.Holidays);
        }

        /// <param name="calendars">
        /// One or more base calendars.
        /// </param>
        /// <param name="name">
        /// The name of the calendar.
        /// </param>
        /// <param name="rule">
        /// The rule by which to join them.
        /// </param>
        public static IBusinessCalendar Create(
            IBusinessCalendar[] calendars,
            string name,
            Rule rule)
        {
            // A null array fails here with NullReferenceException.
            int arrayLength = calendars.Length;

            if (arrayLength == 0)
            {
                throw new ArgumentException(
                    Strings.Get(typeof(JointCalendar), "CalJoinOne"),
                    "calendars");
            }

            // A single calendar is returned unchanged, and name and rule are then ignored.
            if (arrayLength == 1)
            {
                return calendars[0];
            }

            // Folds from the right: [A, B, C] becomes Joint(A, Joint(B, C)), so the first calendar
            // supplies the culture. Only the outermost calendar carries name; the inner ones get
            // an empty name.
            IBusinessCalendar c = calendars[arrayLength - 1];

            for (int i = arrayLength - 2; i > 0; --i)
            {
                c = new JointCalendar(calendars[i], c, string.Empty, rule);
            }
            return new JointCalendar(calendars[0], c, name, rule);
        }
        #endregion

        #region Rule enum type

        public enum Rule
        {
            /// <summary>
            /// Holidays are the joined.
            /// </summary>
            Holidays,
            /// <summary>
            /// Business days are joined, holidays the intersection.
            /// </summary>
            BusinessDays
        }
        #endregion

        private IBusinessCalendar mainCalendar, otherCalendar;
        private bool combineBusinessDays;
    }
}
