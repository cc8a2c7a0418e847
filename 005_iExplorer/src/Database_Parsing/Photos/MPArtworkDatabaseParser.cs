/*
 * Declares an empty parser class whose only member is a constructor that does nothing.
 */
namespace iExplorer.Database_Parsing.Photos
{
    public class MPArtworkDatabaseParser
    {
        public MPArtworkDatabaseParser()
        {
        }
    }
}
