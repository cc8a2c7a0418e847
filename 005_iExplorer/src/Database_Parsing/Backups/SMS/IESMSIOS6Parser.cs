using iExplorer.Database_Parsing.Backups.Contacts;
using iExplorer.Database_Parsing.Utilities;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    internal class IESMSIOS6Parser
    {
        public IESMSIOS6Parser()
        {
        }
    }
}
