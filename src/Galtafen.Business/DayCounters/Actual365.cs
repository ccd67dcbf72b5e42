/*
 * An Actual/365 day counter with no logic of its own: it passes DayCounterBase the Actual
 * convention and the number 365.
 */
using System;
using Galtafen.Business;

using Galtafen.Utilities;
using System.Runtime.InteropServices;

namespace Galtafen.Business.DayCounters
{
    /// <summary>
    /// Actual/365 day counter.
    /// </summary>
    [ComVisibleAttribute(true)]
    [RcsId("$Id: $")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [FactoryItem("act/365")]
    [FactoryItem("act365")]
    public sealed class Actual365 : DayCounterBase, IDayCounter
    {
        /// <summary>
        /// Shared instance named act/365, created through the obsolete public constructor.
        /// </summary>
        public static readonly Actual365 Instance = new Actual365();

        [Obsolete("Use the static Instance member in .NET applications.")]
        public Actual365()
            : this("act/365")
        { }

        /// <summary>
        /// Lets code in the same assembly register the same counter under another name.
        /// </summary>
        internal Actual365(string name)
            : base(name, Convention.Actual, 365)
        { }
    }
}
