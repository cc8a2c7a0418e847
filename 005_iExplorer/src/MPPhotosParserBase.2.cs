/*
 * Abstract base that stores a photo database path and device root.
 */
namespace iExplorer {
    abstract class MPPhotosParserBase {

        protected string _photosDBPath;
        protected IEDeviceRootFSI _deviceRootFSI;

    }
}
