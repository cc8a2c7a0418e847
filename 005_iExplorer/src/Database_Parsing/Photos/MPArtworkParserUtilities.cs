/*
 * Declares an empty utility class whose only member is a constructor that does nothing.
 */
namespace iExplorer.Database_Parsing.Photos
{
    public class MPArtworkParserUtilities
    {
        public MPArtworkParserUtilities()
        {
        }
    }
}
