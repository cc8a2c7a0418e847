namespace iExplorer.Utilities
{
    public static partial class MPUtilities
    {
        /// <summary>
        /// Opens the vendor's purchase page in the browser; the feature that asked for
        /// registration goes with it as the tracking content.
        /// </summary>
        public static void OpenPurchasePageURLInBrowser(string featureName)
            => OpenWebpageURL("https://www.vendor.example/iexplorer/buy", true, featureName ?? "Unknown");
    }
}
