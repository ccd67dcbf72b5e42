using System;
using System.Resources;

namespace Galtafen.Business.Resources
{
    /// <summary>
    /// The library's messages, kept in Strings.resx beside this file.
    /// </summary>
    internal static class Strings
    {
        public static string Get(Type type, string key)
        {
            return new ResourceManager(typeof(Strings).FullName, type.Assembly).GetString(key);
        }

        public static string Format(IFormatProvider provider, string key, params object[] args)
        {
            return string.Format(provider, Get(typeof(Strings), key), args);
        }
    }
}
