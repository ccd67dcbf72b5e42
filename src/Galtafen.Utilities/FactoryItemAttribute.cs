using System;
using System.Collections;
using System.Reflection;
using System.Runtime.InteropServices;

namespace Galtafen.Utilities
{

#region FactoryItemAttribute

/// <summary>
/// <para>This attribute denotes the corresponding class as a factory item
/// derived from a specific base class.  (Specified in the constructor of
/// FactoryItemAttribute.)</para>
/// <para>This attribute is used by the
/// <see cref="Galtafen.Utilities.FactoryItemAttribute.GetSublassesOf(System.Type)"/>
/// and <see cref="Galtafen.Utilities.FactoryItemAttribute.GetItems(System.Type)"/> methods.</para>
/// </summary>
[RcsId("$Id: FactoryItemAttribute.cs,v 1.3 2002/08/30 18:21:12 galtafen Exp $")]
[AttributeUsage(AttributeTargets.Class, Inherited = false, AllowMultiple = true)]
[ComVisible(false)]
public sealed class FactoryItemAttribute : Attribute
{
    //
    // Class members:
    //

    private string name;

    //
    // Constructor:
    //

    public FactoryItemAttribute(string name)
    {
        this.name = name;
    }

    //
    // Properties:
    //

    public string Name
    {
        get { return name; }
    }

    //
    // Methods:
    //

    public static ICollection GetSublassesOf(Type baseClass)
    {
        // Only public types of the base class's own assembly are scanned. Abstract classes and
        // subclasses that lack their own attribute are left out, because the lookup does not
        // inherit.
        ArrayList sublasses = new ArrayList();

        Assembly assembly = baseClass.Assembly;

        foreach (Type exportedType in assembly.GetExportedTypes())
        {
            if (exportedType.IsSubclassOf(baseClass) &&
                !exportedType.IsAbstract &&
                exportedType.GetCustomAttributes(
                    typeof(FactoryItemAttribute), false).Length > 0)
            {
                sublasses.Add(exportedType);
            }
        }

        return sublasses;
    }

    /// <summary>
    /// Returns name to instance, sorted by name. A class marked with several names appears once
    /// under each of them, sharing one object.
    /// </summary>
    public static SortedList GetItems(Type baseClass)
    {
        ICollection sublasses = GetSublassesOf(baseClass);

        // Names are compared without regard to case, so "Foo" and "foo" count as the same key, and
        // a second Add of an existing key throws.
        SortedList items = new SortedList(new CaseInsensitiveComparer());

        foreach (Type type in sublasses)
        {
            object[] factoryItems =
                type.GetCustomAttributes(typeof(FactoryItemAttribute), false);

            // Should not happen:
            if (factoryItems.Length <= 0) continue;

            try
            {
                // A public static field named Instance takes precedence, so a singleton class is
                // listed by that object and never constructed.
                FieldInfo instanceField = type.GetField("Instance");
                object item = instanceField != null ? instanceField.GetValue(null) : null;

                // No static Instance, see if we have a constructor with no args:
                if (item == null)
                {
                    // Throws when no public parameterless constructor exists, and the catch below
                    // skips the type, so the null check after this only catches a null Instance
                    // being replaced.
                    item = type.GetConstructor(Type.EmptyTypes).Invoke(null);
                }

                // Didn't see an Instance member, or a constructor we can call
                // with no args.
                if (item == null) continue;

                foreach (FactoryItemAttribute factoryItem in factoryItems)
                {
                    // A duplicate name, whether from two classes or from one class carrying the
                    // same name twice, throws here and is caught below. That drops every name of
                    // this class not yet added, while the earlier entry keeps the key.
                    items.Add(factoryItem.Name, item);
                }
            }
            catch (Exception)
            {
                // Couldn't instantiate some DataProvider... who cares. :-)
                continue;
            }
        }
        return items;
    }
}

#endregion FactoryItemAttribute

#region RCS keyword attributes

[AttributeUsage(
    AttributeTargets.Assembly | AttributeTargets.Module | AttributeTargets.Class |
    AttributeTargets.Struct | AttributeTargets.Enum | AttributeTargets.Interface,
    Inherited=false)]
[ComVisible(false)]
public sealed class RcsIdAttribute : Attribute
{
    //
    // Class members:
    //
    private string tag;

    //
    // Constructor:
    //
    public RcsIdAttribute(string tag)
    {
        this.tag = tag;
    }

    //
    // Properties:
    //

    public string Tag
    {
        get { return tag; }
    }
}

[AttributeUsage(
    AttributeTargets.Assembly | AttributeTargets.Module | AttributeTargets.Class |
    AttributeTargets.Struct | AttributeTargets.Enum | AttributeTargets.Interface,
    Inherited=false)]
[ComVisible(false)]
public sealed class RcsLogAttribute : Attribute
{
    //
    // Class members:
    //
    private string log;

    //
    // Constructor:
    //
    public RcsLogAttribute(string log)
    {
        this.log = log;
    }

    //
    // Properties:
    //

    public string Log
    {
        get { return log; }
    }
}

#endregion
}
