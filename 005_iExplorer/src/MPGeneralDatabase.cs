/*
 * Declares an empty class whose constructor does nothing and which holds no state.
 */
namespace iExplorer
{
    public class MPGeneralDatabase
    {
        public MPGeneralDatabase()
        {

        }
    }
}
