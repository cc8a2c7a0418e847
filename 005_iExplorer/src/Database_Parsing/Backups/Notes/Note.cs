using System;
using System.Drawing;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Documents;
using System.Windows.Markup;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes {
    public abstract class Note {
		public static readonly Size MaxImageSize = new Size(1000, 1000);

		public string Title { get; set; }

		public virtual string Body { get; set; }

		public DateTime DateModified { get; set; }

		public DateTime DateCreated { get; set; }

		public FlowDocument FlowDocumentContent { get; private set; }

		public virtual Task LoadNoteContent(NoteDecryptor decryptor) {
			// Returns null rather than a completed task when content is already loaded, so callers
			// must check for null before waiting.
			if (FlowDocumentContent != null)
				return null;

			string serializedNote = null;
			var builderTask = Task.Factory.StartNew(() => {
				// WPF elements need an STA thread. The document is built there and passed on as a
				// XAML string, because the objects stay bound to the thread that made them.
				var staThread = new Thread(() => {
					var doc = BuildNoteContent(decryptor);
					serializedNote = XamlWriter.Save(doc);
				});

				staThread.SetApartmentState(ApartmentState.STA);
				staThread.Start();
				staThread.Join();
			}).ContinueWith(t =>
			{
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
		
		public abstract string BuildNoteText(NoteDecryptor decryptor);

		public abstract FlowDocument BuildNoteContent(NoteDecryptor decryptor);

		private void AttachHandlerToHyperlinks() {
			foreach (var block in FlowDocumentContent.Blocks) {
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
