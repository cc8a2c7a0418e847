/*
 * Callback told when an update check ends, and whether to close.
 */
namespace BriviTor_WPF
{
    public interface UpdaterCallback
    {
        void finishedCheckingForUpdate(bool shouldCloseWindow);
    }
}
