// Stand-in for MethodCache.Fody's attribute assembly: the served version (1.3.2) allows the
// attribute on classes and methods only, the program puts it on properties. The weaver that acts
// on it does not run here, so a marked member is computed on each call, with the same result.
using System;

namespace MethodCache.Attributes
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method | AttributeTargets.Property)]
    public class CacheAttribute : Attribute
    {
    }
}
