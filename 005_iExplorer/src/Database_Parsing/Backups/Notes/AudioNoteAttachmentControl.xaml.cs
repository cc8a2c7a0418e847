using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace iExplorer.Database_Parsing.Backups.Notes {
    /// <summary>
    /// An audio recording inside a note: its title and a button that plays or stops the copy the
    /// note made of it (AudioNoteAttachment.FilePath).
    /// </summary>
    public partial class AudioNoteAttachmentControl : UserControl {
        private MediaPlayer player;

        public AudioNoteAttachmentControl() {
            InitializeComponent();
        }

        public AudioNoteAttachmentControl(AudioNoteAttachment attachment) : this() {
            AudioAttachment = attachment;
        }

        public AudioNoteAttachment AudioAttachment { get; set; }

        private void btn_Play_Click(object sender, RoutedEventArgs e) {
            if (player != null) {
                player.Stop();
                player = null;
                btn_Play.Content = "Play";
                return;
            }
            if (AudioAttachment?.FilePath == null) {
                return;
            }
            player = new MediaPlayer();
            player.MediaEnded += (s, args) => btn_Play_Click(s, null);
            player.Open(new Uri(AudioAttachment.FilePath));
            player.Play();
            btn_Play.Content = "Stop";
        }
    }
}
