using System.Collections.Generic;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    /// <summary>
    /// Reads the conversations of a messages database (sms.db); one reader for each layout.
    /// </summary>
    public interface IMessagesDBReader
    {
        List<Chat> ReadChats();
    }
}
