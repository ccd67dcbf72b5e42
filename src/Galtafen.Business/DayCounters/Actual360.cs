/*
 * An Actual/360 day counter that adds no logic of its own: it hands DayCounterBase the Actual
 * convention and the number 360, and year fractions come from the base class.
 */
using System;
using Galtafen.Business;

using Galtafen.Utilities;
using System.Runtime.InteropServices;

namespace Galtafen.Business.DayCounters
{
    /// <summary>
    /// Actual/360 day counter.
    /// </summary>
    [ComVisibleAttribute(true)]
    [RcsId("$Id: $")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [FactoryItem("act360")]
    [FactoryItem("act/360")]
    public sealed class Actual360 : DayCounterBase, IDayCounter
    {
        /// <summary>
        /// Shared instance named act/360, created through the obsolete public constructor.
        /// </summary>
        public static readonly Actual360 Instance = new Actual360();

        [Obsolete("Use the static Instance member in .NET applications.")]
        public Actual360()
            : this("act/360")
        { }

        /// <summary>
        /// Lets code in the same assembly create the same counter under a different name.
        /// </summary>
        internal Actual360(string name)
            : base(name, Convention.Actual, 360)
        { }
    }
}
