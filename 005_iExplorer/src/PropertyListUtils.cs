using System.IO;


namespace iExplorer
{
    /// <summary>
    ///   A collection of static utility methods related to Apple property lists.
    /// </summary>
    public class PropertyListUtils
    {
		#region Public Methods

		/// <summary>
		///   Return the contents of a property list as an XML string, converting binary property lists to XML.
		/// </summary>
		public static string GetPListContentsAsXML(string plistFilePath)
        {
            // A missing file returns null, not an exception.
            if (!File.Exists(plistFilePath))
				return null;

            string sXML = File.ReadAllText(plistFilePath);
            // Only text that starts with "<?xml" after leading whitespace is returned as is.
            // Anything else is reloaded from the path as a binary plist.
            if (!sXML.TrimStart().StartsWith("<?xml"))
            {
                // Code here if it's a binary serialization
                var b = new BinaryPlist();
                b.Load(plistFilePath);

                sXML = b.GetXMLString();
			}

            return sXML;
		}

		#endregion  // Public Methods
	}
}
