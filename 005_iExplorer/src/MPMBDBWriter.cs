/*
 * Declares an empty writer class with only a parameterless constructor.
 */
namespace iExplorer {
    class MPMBDBWriter {
        public MPMBDBWriter() { }
    }
}
