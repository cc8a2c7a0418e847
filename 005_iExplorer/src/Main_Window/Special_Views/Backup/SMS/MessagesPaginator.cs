/*
 * Splits a sequence of message parts into PDF pages by measuring real WPF controls. The enumerator
 * is advanced once in the constructor, so Current always holds the next part not yet placed.
 * Callers repeat GetNextPage until it returns null. The first page loses the header's height when
 * the header setting is on. A part taller than an empty page is split into line chunks, which are
 * queued in OverflowPages and handed out one per call before normal filling resumes.
 */
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows;
using iExplorer.Database_Parsing.Backups.SMS;
using iExplorer.Main_Window.Special_Views.SMS;
using iExplorer.Properties;
using iExplorer.Utilities;

namespace iExplorer.Main_Window.Special_Views.Backup.SMS {
	public class MessagesPaginator {
		private IEnumerator<MessagePart> MessagePartsEnumerator { get; }

		/// <summary>
		/// Set once the enumerator runs past the last part, including when the input is empty from
		/// the start.
		/// </summary>
		private bool NoMoreMessageParts { get; set; }

		private bool HasHeader { get; set; }

		/// <summary>
		/// A collection of FULL PAGES, with the messages that might not fit on this page.
		/// </summary>
		private Queue<List<MessagePart>> OverflowPages { get; set; } = new Queue<List<MessagePart>>();

		/// <summary>
		/// Cleared by the first GetNextPage call, so only one page ever reserves header space.
		/// </summary>
		private bool IsFirstPage { get; set; } = true;

		public MessagesPaginator(IEnumerable<MessagePart> messageParts) {
			MessagePartsEnumerator = messageParts.GetEnumerator();
			if (!MessagePartsEnumerator.MoveNext())
				NoMoreMessageParts = true;
			HasHeader = Settings.Default.MessagesPDFIncludeHeader;
		}

		public IEnumerable<MessagePart> GetNextPage() {
			if (NoMoreMessageParts && !OverflowPages.Any())
				return null;

			// only leave space for header on the first page when there is a header
			var withHeader = HasHeader && IsFirstPage;
			// With no header, maxHeight is (1056 - 2*48) - 36 = 924. On the first page it also
			// subtracts the header height measured for the current part's chat.
			var maxHeight = PDFLayoutControl.AvailableHeight - PDFLayoutControl.FooterHeight - (withHeader ? GetHeaderHeight(MessagePartsEnumerator.Current) : 0.0);
			IsFirstPage = false;

			var msgs = new List<MessagePart>();
			var cummulativeHeight = 0.0;
			// When a page is returned on overflow, the enumerator is not advanced, so the part
			// that did not fit becomes the first part of the next page.
			do {
				if (OverflowPages.Any())
					return OverflowPages.Dequeue();
				var mp = MessagePartsEnumerator.Current.MessagePartForExport();

				var h = GetMessagePartHeight(mp);
				var overflow = cummulativeHeight + h > maxHeight;

				// A page that already has messages, or the header page even when it is empty, ends
				// here. An oversized part therefore gets a fresh page and is split only if it
				// overflows a page that has no header.
				if ((withHeader || msgs.Any()) && overflow)
					return msgs;

				if (overflow) {
					// The message is too tall for the page (even if empty), so we break it up into smaller pieces
					// Split from the chat's own part, so each piece's original is found in the export's list (its progress)
					OverflowPages = SplitLongMessage(MessagePartsEnumerator.Current);
					// Steps past the part that was just split, so its pieces are not produced
					// twice.
					if (!MessagePartsEnumerator.MoveNext())
						NoMoreMessageParts = true;

					return OverflowPages.Dequeue();
				}

				msgs.Add(mp);
				cummulativeHeight += h;

			} while (MessagePartsEnumerator.MoveNext());
			NoMoreMessageParts = true;
			return msgs;
		}

		private static double GetHeaderHeight(MessagePart msg) {
			var layout = new PDFLayoutControl {Chat = msg.MessageItem.Parent, PageNumber = 1};
			layout.Measure(new Size(PDFLayoutControl.PageWidth, double.PositiveInfinity));
			layout.Arrange(new Rect(layout.DesiredSize));
			layout.UpdateLayout();
			return layout.HeaderHeight;
		}

		private static double GetMessagePartHeight(MessagePart msg) {
			var control = new MessagePartControl { DataContext = msg };
			control.Measure(new Size(PDFLayoutControl.AvailableWidth, double.PositiveInfinity));
			control.Arrange(new Rect(control.DesiredSize));
			control.UpdateLayout();

			return control.ActualHeight;
		}

		private Queue<List<MessagePart>> SplitLongMessage(MessagePart mp) {
			var result = new Queue<List<MessagePart>>();
			// Wrapped lines are grouped by Partition(40), and each group becomes one single-part
			// page marked as a split piece.
			GetLines(mp.Text)
				.Partition(40)
				.ForEach(p =>
					result.Enqueue(new List<MessagePart> {mp.MessagePartForSplit(string.Join("\n", p), true, true)}));
			return result;
		}

		private IEnumerable<string> GetLines(string text) {
			// Text is split on CRLF, CR or LF, and each line is then cut every 50 text elements,
			// so combining sequences and surrogate pairs stay whole. A 120-element line gives
			// pieces of 50, 50 and 20, while an empty line yields nothing.
			foreach (var line in System.Text.RegularExpressions.Regex.Split(text, @"\r\n|\r|\n")) {
				var ee = StringInfo.GetTextElementEnumerator(line);
				var sb = new StringBuilder();
				var count = 0;
				while (ee.MoveNext()) {
					sb.Append(ee.Current);
					count++;
					if (count != 50) continue;

					yield return sb.ToString();
					sb.Clear();
					count = 0;
				}
				if (sb.Length > 0)
					yield return sb.ToString();
			}
		}

	}
}
