using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Documents;
using System.Windows.Markup;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes {
    public abstract class Note : INotifyPropertyChanged {
		public static readonly Size MaxImageSize = new Size(1000, 1000);

		public virtual string Title { get; set; }

		public virtual string Body { get; set; }

		/// <summary>
		/// The title an exported note's file is named by ("Untitled Note" for a note without one).
		/// </summary>
		public virtual string TitleForExport => string.IsNullOrWhiteSpace(Title) ? "Untitled Note" : Title.Trim();

		public virtual DateTime DateModified { get; set; }

		public virtual DateTime DateCreated { get; set; }

		public FlowDocument FlowDocumentContent { get; private set; }

		public virtual Task LoadNoteContent(NoteDecryptor decryptor) {
			// Returns null rather than a completed task when content is already loaded, so callers
			// must check for null before waiting.
			if (FlowDocumentContent != null)
				return null;

			string serializedNote = null;
			ExceptionDispatchInfo buildError = null;
			var builderTask = Task.Factory.StartNew(() => {
				// WPF elements need an STA thread. The document is built there and passed on as a
				// XAML string, because the objects stay bound to the thread that made them.
				var staThread = new Thread(() => {
					try {
						var doc = BuildNoteContent(decryptor);
						serializedNote = XamlWriter.Save(doc);
					} catch (Exception ex) {
						buildError = ExceptionDispatchInfo.Capture(ex);
					}
				});

				staThread.SetApartmentState(ApartmentState.STA);
				staThread.Start();
				staThread.Join();
				buildError?.Throw();
			}).ContinueWith(t =>
			{
				t.GetAwaiter().GetResult();
				// Parsing on the captured context makes the UI thread own the document. That
				// requires LoadNoteContent to be called from the UI thread.
				FlowDocumentContent = (FlowDocument)XamlReader.Parse(serializedNote);
				// XamlWriter does not save event handlers, so they are attached after parsing.
				// Only hyperlinks directly inside top-level paragraphs get them.
				AttachHandlerToHyperlinks();
				FlowDocumentContent.MaxPageWidth = 500;
			}, TaskScheduler.FromCurrentSynchronizationContext());

			return builderTask;
		}
		
		/// <summary>
		/// The note's content as XAML, built once on an STA thread (with the reader's decryptor);
		/// the notes view parses it on its own thread and attaches the hyperlinks' handler.
		/// </summary>
		public string SerializedNote { get; private set; }

		public void LoadNoteContent() {
			if (SerializedNote != null)
				return;
			var staThread = new Thread(() => {
				try {
					SerializedNote = XamlWriter.Save(BuildNoteContent());
				} catch (Exception ex) {
					TorriVo.LogViewer.LogEvent(TorriVo.LogLevel.ERROR, "Error building note: " + ex.Message);
				}
			});
			staThread.SetApartmentState(ApartmentState.STA);
			staThread.Start();
			staThread.Join();
		}

		// Each kind of note builds its text and content in one of the two forms: the older notes
		// are handed the decryptor, the newer ones take their folder reader's (Decryptor).
		public virtual string BuildNoteText(NoteDecryptor decryptor) => BuildNoteText();

		public virtual FlowDocument BuildNoteContent(NoteDecryptor decryptor) => BuildNoteContent();

		public virtual string BuildNoteText() => BuildNoteText(Decryptor);

		public virtual FlowDocument BuildNoteContent() => BuildNoteContent(Decryptor);

		/// <summary>
		/// The decryptor of the note's reader (for locked notes); none for notes that can't be locked.
		/// </summary>
		public virtual NoteDecryptor Decryptor => null;

		/// <summary>
		/// The folder the note was read into.
		/// </summary>
		public NoteFolder Parent { get; set; }

		public event PropertyChangedEventHandler PropertyChanged;

		public virtual void OnPropertyChanged(string propertyName) {
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		public void AttachHandlerToHyperlinks(FlowDocument document = null) {
			foreach (var block in (document ?? FlowDocumentContent).Blocks) {
				if (block is Paragraph paragraph) {
					foreach (var inline in paragraph.Inlines) {
						if (inline is Hyperlink hyperlink) {
							hyperlink.RequestNavigate += Hyperlink_RequestNavigate;
						}
					}
				}
			}
		}

		private void Hyperlink_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e) {
			MPUtilities.OpenWebpageURL(e.Uri.AbsoluteUri);
			e.Handled = true;
		}

		public virtual bool IsEncrypted => false;
	}
}
