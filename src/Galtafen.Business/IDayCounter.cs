using System;

namespace Galtafen.Business
{
    /// <summary>
    /// Measures the time between two dates as a fraction of a year.
    /// </summary>
    public interface IDayCounter
    {
        double YearFraction(DateTime startDate, DateTime endDate);
    }
}
