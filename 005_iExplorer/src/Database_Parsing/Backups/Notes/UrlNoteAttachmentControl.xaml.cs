/*
 * WPF user control that shows a URL attachment as a title, a host summary and a thumbnail. The
 * second constructor copies these values from an attachment and a thumbnail path. Each property
 * raises PropertyChanged so bindings in the XAML refresh. The parameterless constructor leaves all
 * three values null.
 */
using System;
using System.ComponentModel;
using System.Windows.Controls;

namespace iExplorer.Database_Parsing.Backups.Notes {
    public partial class UrlNoteAttachmentControl : UserControl, INotifyPropertyChanged {
        public UrlNoteAttachmentControl() {
            InitializeComponent();
        }

        public UrlNoteAttachmentControl(UrlNoteAttachment attachment, string thumbnailPath) {
            InitializeComponent();
            Title = attachment.Title;
            // Summary is evaluated here, so an attachment with a null or relative Url makes
            // construction throw.
            Summary = attachment.Summary;
            ThumbnailPath = thumbnailPath;
        }

        private string _title;
        public string Title {
            get => _title;
            set {
                // string.Equals compares by ordinal and treats two nulls as equal, so only real
                // changes raise a notification.
                if (string.Equals(_title, value)) {
                    return;
                }

                _title = value;
                OnPropertyChanged(nameof(Title));
            }
        }
        
        private string _summary;
        public string Summary {
            get => _summary;
            set {
                if (string.Equals(_summary, value)) {
                    return;
                }

                _summary = value;
                OnPropertyChanged(nameof(Summary));
            }
        }
        
        private string _thumbnailPath;
        public string ThumbnailPath {
            get => _thumbnailPath;
            set {
                if (string.Equals(_thumbnailPath, value)) {
                    return;
                }

                _thumbnailPath = value;
                OnPropertyChanged(nameof(ThumbnailPath));
            }
        }

        #region INotifyPropertyChanged Membership
        [field:NonSerialized] public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Handlers run synchronously on the caller's thread, which for a WPF control is normally
        /// the UI thread.
        /// </summary>
        public virtual void OnPropertyChanged(string propertyName) {
            var handler = PropertyChanged;
            if (handler != null) {
                var e = new PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }
        #endregion
    }
}
