using System.Diagnostics;
using System.Windows.Controls;

namespace iExplorer.Database_Parsing.Backups.Notes
{
    /// <summary>
    /// An audio recording inside a shown note: a button with the recording's name that plays the copy
    /// made for the note (FilePath) in the system's player.
    /// </summary>
    public class AudioNoteAttachmentControl : UserControl
    {
        public AudioNoteAttachmentControl(AudioNoteAttachment attachment)
        {
            var button = new Button { Content = "\u25B6 " + (attachment.Title ?? attachment.FileName), HorizontalAlignment = System.Windows.HorizontalAlignment.Left };
            button.Click += (s, e) => Process.Start(attachment.FilePath);
            Content = button;
        }
    }
}
