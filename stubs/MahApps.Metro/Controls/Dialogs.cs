// Stand-in for MahApps.Metro's dialogs: the answer a message dialog gives.
namespace MahApps.Metro.Controls.Dialogs
{
    public enum MessageDialogResult
    {
        Negative = 0,
        Affirmative = 1
    }
}
