
/*
 * Declares an empty internal parser class with only a constructor.
 */
namespace iExplorer.Database_Parsing.Backups.SMS
{
    internal class IESMSIOS6Parser
    {
        public IESMSIOS6Parser()
        {
        }
    }
}
