namespace Galtafen.Business
{
    /// <summary>
    /// Units of a <see cref="Period"/>; Period.ToString writes the first letter of each name.
    /// </summary>
    public enum TimeUnit
    {
        Days,
        Weeks,
        Months,
        Years
    }
}
