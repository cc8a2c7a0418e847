/*
 * Renders one page of messages into its own temporary XPS file and returns that file's path. The
 * class is a paginator with a single page: GetPage lays out a PDFLayoutControl built from the
 * stored messages, chat, page number and date range. WriteOnePageXpsFile drives the write, then
 * closes the package and removes it from PackageStore, and waits for the dispatcher to go idle so
 * the file is released and complete.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Packaging;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Threading;
using System.Windows.Xps.Packaging;
using iExplorer.Database_Parsing.Backups.SMS;
using iExplorer.Properties;
using iExplorer.Utilities;

namespace iExplorer.Main_Window.Special_Views.Backup.SMS {
	public class MessagesXpsWriter: DocumentPaginator, IDocumentPaginatorSource {
		public static string WriteOnePageXpsFile(IEnumerable<MessagePart> messages, int pageNumber, Chat chat, string dateRangeString) {
			// A new GUID name gives each page a distinct file in the temporary directory.
			var temp = Path.Combine(MPUtilities.TempDirectory, Guid.NewGuid().ToString());

			var xpsDocument = new XpsDocument(temp, FileAccess.Write);
			var xw = XpsDocument.CreateXpsDocumentWriter(xpsDocument);

			var xd = new MessagesXpsWriter(messages, pageNumber, chat, dateRangeString);
			// The writer asks this paginator for its pages, and here that means only GetPage(0).
			xw.Write(xd);

			// destroy temporary packages to allow editing of file later
			PackageStore.GetPackage(xpsDocument.Uri).Close();
			PackageStore.RemovePackage(xpsDocument.Uri);

			// ensure that the package is completely flushed to file after closing package store
			Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.SystemIdle,
				new DispatcherOperationCallback(delegate { return null; }), null);

			return temp;
		}

		private IEnumerable<MessagePart> MessagesForPage { get; }
		private Chat ParentChat { get; }
		private string DateRangeString { get; }
		/// <summary>
		/// The page's position in the whole export, shown by the layout. It is separate from the
		/// paginator's own index, which is always 0.
		/// </summary>
		private int AbsolutePageNumber { get; }

		public override Size PageSize { get; set; } = new Size(PDFLayoutControl.PageWidth, PDFLayoutControl.PageHeight);

		private MessagesXpsWriter(IEnumerable<MessagePart> messagesForPage, int pageNumber, Chat chat, string dateRangeString) {
			MessagesForPage = messagesForPage;
			AbsolutePageNumber = pageNumber;
			ParentChat = chat;
			DateRangeString = dateRangeString;
		}

		DocumentPaginator IDocumentPaginatorSource.DocumentPaginator => this;

		public override bool IsPageCountValid => true;
		public override int PageCount => 1;
		public override IDocumentPaginatorSource Source => this;

		public override DocumentPage GetPage(int pageNumber) {
			// PageCount is 1, so 0 is the only valid index.
			if (pageNumber != 0) {
				throw new ArgumentOutOfRangeException();
			}

			var v = new PDFLayoutControl {
				MessagesForPage = MessagesForPage,
				Chat = ParentChat,
				PageNumber = AbsolutePageNumber,
				DateRangeString = DateRangeString
			};
			// Measure, Arrange and UpdateLayout must all run before the control is wrapped in a
			// DocumentPage, or its visual would be captured before layout.
			v.Measure(PageSize);
			v.Arrange(new Rect(v.DesiredSize));
			v.UpdateLayout();
			return new DocumentPage(v);
		}
	}
}
