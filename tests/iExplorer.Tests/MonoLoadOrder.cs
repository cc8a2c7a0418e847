using System;
using System.Runtime.CompilerServices;

// On CI under Mono, two test classes that first reached the phone number library at the same time
// once failed there with "Method has zero rva", so the tests here run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace iExplorer.Tests
{
    /// <summary>
    /// Under Mono a class whose field names a class that has already failed to load (FileSystemItem
    /// and the other WPF-holding classes) fails too, while laid out before that failure it loads.
    /// The task base that every export derives from holds a FileSystemItem field, and the readers
    /// touch the backup item, so the task base is laid out when this assembly loads.
    /// </summary>
    static class MonoLoadOrder
    {
        [ModuleInitializer]
        internal static void LayOutTaskBase()
        {
            RuntimeHelpers.RunClassConstructor(typeof(Tasks.IETask).TypeHandle);
            // The notes readers hold the backup item too.
            RuntimeHelpers.RunClassConstructor(typeof(Database_Parsing.Backups.Notes.DB_Reader.IOS9DbReader).TypeHandle);
            RuntimeHelpers.RunClassConstructor(typeof(Database_Parsing.Backups.Notes.DB_Reader.IOS4DbReader).TypeHandle);
        }
    }
}

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Method, Inherited = false)]
    sealed class ModuleInitializerAttribute : Attribute { }
}
