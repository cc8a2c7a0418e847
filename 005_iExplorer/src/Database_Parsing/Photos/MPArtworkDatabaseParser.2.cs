/*
 * An empty class that has only a no-argument constructor and no state.
 */
using System.Windows;
using System.Windows.Threading;

namespace iExplorer.Database_Parsing.Photos {
    class MPArtworkDatabaseParser
    {
        public MPArtworkDatabaseParser()
        {
        }
    }
}
