/*
 * Checks that FactoryItemAttribute.GetItems maps each registered name to the shared instance of a
 * subclass of the given base, and that an Observable re-raises a source's change as its own until
 * it unregisters. The counts assert how many entries each lookup holds.
 */
using System;
using Galtafen.Business;
using Galtafen.Business.Calendars;
using Galtafen.Business.DayCounters;
using Galtafen.Utilities;
using Xunit;

public class FactoryAndObservableTests
{
    [Fact]
    public void FactoryFindsItemsByAnyOfTheirNames()
    {
        var counters = FactoryItemAttribute.GetItems(typeof(DayCounterBase));
        Assert.Same(Actual365.Instance, counters["act/365"]);
        Assert.Same(Actual365.Instance, counters["ACT365"]);
        Assert.Same(ActualActualISDA.Instance, counters["act/act (ISDA)"]);
        Assert.Equal(10, counters.Count);
        var calendars = FactoryItemAttribute.GetItems(typeof(CalendarBase));
        Assert.Same(TARGET.Instance, calendars["EUR"]);
        Assert.Same(Zurich.Instance, calendars["zur"]);
        Assert.Equal(8, calendars.Count);
        // A base class of another assembly is looked up in its own.
        Assert.IsType<Square>(FactoryItemAttribute.GetItems(typeof(Shape))["square"]);
    }

    public abstract class Shape { }

    /// <summary>
    /// Square is registered under "square" and found through a base class declared in this test
    /// assembly, and the lookup yields an instance of it.
    /// </summary>
    [FactoryItem("square")]
    public class Square : Shape { }

    class Source : Observable
    {
        public void Raise(EventArgs e) => OnChanged(e);
    }

    class Follower : Observable
    {
        public Follower(IObservable source) => RegisterWith(source);
        public void Leave(IObservable source) => UnregisterWith(source);
    }

    [Fact]
    public void ObservableForwardsASourcesChange()
    {
        var source = new Source();
        var follower = new Follower(source);
        object sender = null;
        EventArgs args = null;
        follower.Changed += (s, e) => { sender = s; args = e; };
        var change = new EventArgs();
        source.Raise(change);
        // The follower raises Changed with itself as the sender, but it passes on the source's
        // EventArgs object unchanged.
        Assert.Same(follower, sender);
        Assert.Same(change, args);
        follower.Leave(source);
        sender = null;
        // After UnregisterWith, the source's change no longer reaches the follower's handlers.
        source.Raise(change);
        Assert.Null(sender);
    }
}
