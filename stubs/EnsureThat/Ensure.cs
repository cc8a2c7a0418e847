// Stand-in for the EnsureThat argument-check library (not served here): the null checks the
// program calls, throwing as the library does.
using System;

namespace EnsureThat
{
    public static class EnsureArg
    {
        public static T IsNotNull<T>(T value, string paramName = null) where T : class
        {
            if (value == null) throw new ArgumentNullException(paramName);
            return value;
        }
    }

    public static class Ensure
    {
        public static Param<T> That<T>(T value, string name = null) => new Param<T>(name, value);
    }

    public struct Param<T>
    {
        public readonly string Name;
        public readonly T Value;

        public Param(string name, T value)
        {
            Name = name;
            Value = value;
        }

        public Param<T> IsNotNull()
        {
            if (Value == null) throw new ArgumentNullException(Name);
            return this;
        }
    }
}
