/*
 * Declares an internal class MPGeneralDatabase with no members.
 */
using System.Data.SQLite;
using System.Data.Common;

namespace iExplorer
{
    class MPGeneralDatabase
    {
    }
}
