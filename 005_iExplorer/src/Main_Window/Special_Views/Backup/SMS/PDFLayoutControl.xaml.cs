/*
 * A page template for the message PDF. It exposes bindable chat, messages, page number and date
 * range, and holds the page geometry that the paginator and XPS writer share. The sizes are WPF
 * device-independent units at 96 per inch, so 816 by 1056 is 8.5 by 11 inches. The header appears
 * only on page 1 when the header setting is on, and its height can be read once the control has
 * been laid out.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.SMS;
using iExplorer.Properties;

namespace iExplorer.Main_Window.Special_Views.Backup.SMS {

	public partial class PDFLayoutControl : UserControl, INotifyPropertyChanged {
		/// <summary>
		/// AvailableWidth is 816 - 2*48 - 2*60 = 600, and AvailableHeight is 1056 - 2*48 = 960. The
		/// footer height is subtracted separately by the paginator.
		/// </summary>
		public const double PageWidth       = 816.0,
							PageHeight      = 1056.0,
							OuterMargin     = 48,
							MessageSideMargin = 60,
							AvailableWidth  = PageWidth - OuterMargin * 2 - MessageSideMargin * 2,
							AvailableHeight = PageHeight - OuterMargin * 2,
							FooterHeight    = 36.0;

		public static readonly Thickness MarginValue        = new Thickness(OuterMargin);
		public static readonly Thickness MessageMarginValue = new Thickness(MessageSideMargin, 0, MessageSideMargin, 0);

		public PDFLayoutControl() {
			InitializeComponent();
		}

		private Chat c;
		public Chat Chat {
			get => c;
			set {
				if (Equals(c, value)) return;

				c = value;
				OnPropertyChanged(nameof(Chat));
			}

		}

		private IEnumerable<MessagePart> parts;
		public IEnumerable<MessagePart> MessagesForPage {
			get => parts;
			set {
				if (Equals(parts, value)) return;

				parts = value;
				OnPropertyChanged(nameof(MessagesForPage));
			}
		}

		private int pageNum;
		public int PageNumber {
			get => pageNum;
			set {
				if (pageNum == value) return;

				pageNum = value;
				// ShowFirstPageHeader depends on PageNumber, so bindings to it are notified
				// whenever the page number changes.
				OnPropertyChanged(nameof(ShowFirstPageHeader));
				OnPropertyChanged(nameof(PageNumber));
			}
		}

		private string dRS;
		public string DateRangeString {
			get => dRS;
			set {
				if (string.Equals(dRS, value, System.StringComparison.Ordinal)) return;

				dRS = value;
				OnPropertyChanged(nameof(DateRangeString));
			}
		}

		/// <summary>
		/// Changes to the setting raise no notification here; it is reread only when PageNumber
		/// changes.
		/// </summary>
		public bool ShowFirstPageHeader => Settings.Default.MessagesPDFIncludeHeader && PageNumber == 1;

		/// <summary>
		/// Valid only after Measure and Arrange; before layout ActualHeight is 0.
		/// </summary>
		public double HeaderHeight => this.pnlHeader.ActualHeight;

		[field: NonSerialized]
		public event PropertyChangedEventHandler PropertyChanged;

		public virtual void OnPropertyChanged(string propertyName) {
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
