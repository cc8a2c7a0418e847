/*
 * Shared state for photo parsers: cached database path and device root.
 */
namespace iExplorer
{
	public abstract class MPPhotosParserBase
	{
		protected string _photosDBPath;
		protected IEDeviceRootFSI _deviceRootFSI;
	}
}
