using System.IO;

namespace iExplorer
{
    class PropertyListUtils
    {
        /// <summary>
        /// Returns XML text whether the file is stored as XML or binary; anything not starting with
        /// an XML declaration, after leading whitespace, is parsed as binary.
        /// </summary>
        public static string GetPListContentsAsXML(string plistFilePath)
        {
            var fileContents = File.ReadAllText(plistFilePath);

            if (fileContents.TrimStart().StartsWith("<?xml"))
            {
                // is a valid XML
                return fileContents;
            }

            // it's probably a binary file, so we need to load in the proper format first
            BinaryPlist binaryPlist = new BinaryPlist();
            binaryPlist.Load(plistFilePath);
            return binaryPlist.GetXMLString();
        }
    }
}
