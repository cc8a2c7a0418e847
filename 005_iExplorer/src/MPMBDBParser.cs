/*
 * Declares an empty parser class with only a parameterless constructor.
 */
namespace iExplorer {
    class MPMBDBParser {
        public MPMBDBParser() { }
    }
}
