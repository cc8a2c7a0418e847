namespace iExplorer.Database_Parsing.Backups
{
    /// <summary>
    /// What every backup database reader offers: parsing its database and the item that shows it.
    /// The readers get both from IEBackupParser.
    /// </summary>
    public interface IEBackupParserProtocol
    {
        void BeginParsing();

        FileSystemItem GetActiveFSI();
    }
}
