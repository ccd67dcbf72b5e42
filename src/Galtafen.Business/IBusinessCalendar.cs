using System;
using System.Globalization;

namespace Galtafen.Business
{
    /// <summary>
    /// A market's calendar of business days.
    /// </summary>
    public interface IBusinessCalendar
    {
        bool IsBusinessDay(DateTime date);

        CultureInfo Culture { get; }

        Calendar Calendar { get; }
    }
}
