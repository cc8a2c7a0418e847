/*
 * Identifies a file system item by domain and path, with value equality on both strings so
 * locators can act as dictionary or set keys.
 */
using Humanizer.Bytes;

namespace iExplorer
{
    public class FSILocator
    {
        public string Domain { get; private set; }
        public string Path { get; private set; }

        public FSILocator(string domain, string path)
        {
            Domain = domain;
            Path = path;
        }

        public override int GetHashCode()
        {
            // XOR of the two string hashes; both must be non-null or this throws.
            return Domain.GetHashCode() ^ Path.GetHashCode();
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            FSILocator locator = obj as FSILocator;

            if (locator == null)
                return false;

            return Domain == locator.Domain && Path == locator.Path;
        }
    }
}
