/*
 * Lets derived objects raise a Changed event and pass on changes from other observables.
 * RegisterWith hooks Notify onto each source's Changed event, so a change in a source calls
 * Notify, which by default raises this object's own Changed with the same arguments. Update sends
 * a change of its own down the same path, and derived classes can override Notify to react before
 * forwarding.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace Galtafen.Utilities
{
[ComSourceInterfaces(typeof(COM.IObserveableEvents))]
[ComVisible(false)]
[RcsId("$Id: Observable.cs,v 1.5 2002/08/30 18:21:12 galtafen Exp $")]
public abstract class Observable : IObservable
{
    public event EventHandler Changed;

    protected Observable()
    {
    }

    protected void OnChanged()
    {
        OnChanged(EventArgs.Empty);
    }

    protected virtual void OnChanged(EventArgs e)
    {
        // Changed is null while no handler is attached, so this check keeps an unobserved object
        // from throwing.
        if (Changed != null)
        {
            Changed(this, e);
        }
    }

    protected virtual void Notify(object sender, EventArgs e)
    {
        OnChanged(e);
    }

    protected void Update()
    {
        Notify(this, EventArgs.Empty);
    }

    protected virtual void RegisterWith(IEnumerable observables)
    {
        if (observables == null) return;

        foreach (IObservable observable in observables)
        {
            if (observable != null)
            {
                observable.Changed += new EventHandler(Notify);
            }
        }
    }

    protected virtual void RegisterWith(IObservable observable)
    {
        if (observable != null)
        {
            observable.Changed += new EventHandler(Notify);
        }
    }

    protected virtual void UnregisterWith(IObservable observable)
    {
        if (observable != null)
        {
            // A fresh delegate still removes the earlier one, because delegates to the same method
            // on the same target compare equal.
            observable.Changed -= new EventHandler(Notify);
        }
    }
}


[ComVisible(false)]
public interface IObservable
{
    event EventHandler Changed;
}
}

namespace Galtafen.Utilities.COM
{
[ComVisible(true),
InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
public interface IObserveableEvents
{
    [Description("The Changed event signals a change in this object.")]
    void Changed();
}
}
