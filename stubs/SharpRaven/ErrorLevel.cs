// Stand-in for the SharpRaven error-report client (not served here): only the report level
// that the program's BugTracker and its callers name.
namespace SharpRaven.Data
{
    public enum ErrorLevel
    {
        Fatal,
        Error,
        Warning,
        Info,
        Debug
    }
}
