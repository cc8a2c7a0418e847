namespace iExplorer.Database_Parsing.Backups.SMS
{
    public partial class MessagesDBReaderLegacy : IMessagesDBReader
    {
    }
}
