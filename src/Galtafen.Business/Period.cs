/*
 * Represents a span as a count of a TimeUnit. It parses strings such as 6M or 1Y, formats them
 * back, reports how many periods fit into a year, and shifts a DateTime with + and -. Parse and
 * ToString both rely on the first letter of the unit name, and subtraction is carried out as
 * addition of the negated length.
 */
using System;
using ComponentModel = System.ComponentModel;
using Runtime = System.Runtime;

namespace Galtafen.Business
{
    /// <summary>
    /// Time period described by a number of a given time unit.
    /// </summary>
    [Galtafen.Utilities.RcsId("$Id: Period.cs,v 1.5 2002/08/30 18:21:10 galtafen Exp $")]
    [
    ComponentModel.Description(
         "Time period described by a number of a given time unit.")
    ]
    public struct Period
    {
        #region Data Members

        /// <summary>
        /// The length may be zero or negative; subtraction depends on negative lengths.
        /// </summary>
        public int Length;

        public TimeUnit Units;

        #endregion

        #region Constructors

        public Period(int length, TimeUnit units)
        {
            Length = length;
            Units = units;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Months give a count only when the length divides 12, so 3M gives 4 and 5M throws; a zero
        /// month length fails on the modulus with DivideByZeroException. Only 1Y is accepted for
        /// years, and days and weeks always throw.
        /// </summary>
        public int Frequency
        {
            get
            {
                switch (Units)
                {
                    case TimeUnit.Months:
                        if (12 % Length == 0)
                        {
                            return 12 / Length;
                        }
                        break;
                    case TimeUnit.Years:
                        if (Length == 1)
                        {
                            return Length;
                        }
                        break;
                }
                throw new InvalidOperationException(
                    Resources.Strings.Get(
                        this.GetType(),
                        "PrdFreq")
                );
            }
        }

        #endregion

        #region Public Methods

        [
        ComponentModel.Description("A stringified representation of this object."),
        Runtime.InteropServices.DispId(0)
        ]
        public override string ToString()
        {
            // Six months gives 6m; the lower-case letter is one that Parse accepts again.
            return (
                Length.ToString() +
                Units.ToString().Substring(0, 1).ToLower());
        }

        #endregion

        #region Static Methods

        public static Period Parse(string periodString)
        {
            // Trimming first keeps trailing spaces from moving the unit letter away from the last
            // position.
            periodString = periodString.Trim();

            if (periodString.Length < 2)
            {
                throw new ArgumentException(
                    Resources.Strings.Get(typeof(Period), "PrdParseLen"),
                    "periodString");
            }

            // The first unit letter found must be the last character, which rejects strings with
            // no letter (-1) and strings such as 1M2.
            int charPos = periodString.IndexOfAny("DdWwMmYy".ToCharArray());

            if (charPos != periodString.Length - 1)
            {
                throw new ArgumentException(
                    Resources.Strings.Get(typeof(Period), "PrdParseUnit"),
                    "periodString");
            }

            TimeUnit units = TimeUnit.Days;

            // No default case is needed because charPos always points at one of the eight letters
            // searched for.
            switch (periodString[charPos])
            {
                case 'D':
                case 'd':
                    units = TimeUnit.Days;
                    break;
                case 'W':
                case 'w':
                    units = TimeUnit.Weeks;
                    break;
                case 'M':
                case 'm':
                    units = TimeUnit.Months;
                    break;
                case 'Y':
                case 'y':
                    units = TimeUnit.Years;
                    break;
            }

            // The prefix goes to int.Parse, so a sign is allowed and 1.5M throws FormatException.
            return new Period(
                int.Parse(periodString.Substring(0, charPos)),
                units);
        }

        public static DateTime operator +(
            DateTime date,
            Period p)
        {
            // AddMonths and AddYears clamp to the end of the month, so 31 January plus 1M lands on
            // the last day of February.
            switch (p.Units)
            {
                case TimeUnit.Days:
                    return date.AddDays((double)p.Length);
                case TimeUnit.Weeks:
                    return date.AddDays((double)(p.Length * 7));
                case TimeUnit.Months:
                    return date.AddMonths(p.Length);
                case TimeUnit.Years:
                    return date.AddYears(p.Length);
                default:
                    throw new ArgumentOutOfRangeException(
                        "p",
                        p.Units,
                        Resources.Strings.Get(typeof(Period), "PrdUnit"));
            }
        }

        public static DateTime operator -(
            DateTime date,
            Period p)
        {
            // Subtraction adds the negated length, so the same month-end clamping applies going
            // backwards.
            return date + new Period(-p.Length, p.Units);
        }
        #endregion
    }
}
