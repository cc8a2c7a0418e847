using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;

using iExplorer.Database_Parsing.Backups.Notes;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IENotesDetailsControl.xaml
	/// </summary>
	internal partial class IENotesDetailsControl : IECenterViewAreaUserControl
	{
		public IENotesControl ParentNotesControl { get; set; }
		public string currentNotePath;
		public IENoteBackupItem _currentNote;

		public IENotesDetailsControl()
		{
			InitializeComponent();
			rtb_NotesBody.IsReadOnly = true;
			lbl_NoteName.Content = "";
			lbl_DaysSinceModified.Content = "";
			lbl_DateModified.Content = "";
		}

		/// <summary>
		/// Any exception while showing a note is swallowed, so a note that fails to display leaves
		/// the previous details on screen.
		/// </summary>
		private void notesDataGrid_SelectionChanged(object sender , SelectionChangedEventArgs e)
		{
			if (notesDataGrid.SelectedItem != null)
			{
				try
				{
					// Only the first selected note is shown when several are selected.
					_currentNote = (IENoteBackupItem)notesDataGrid.SelectedItems[0];
					DisplayNoteContents();
					// The current search text is reapplied after the selection changes.
					ParentNotesControl.FilterTextChanged(this.ParentNotesControl.ParentTabItemControl.tb_Search.Text);
				}
				catch { }
			}
		}

		private void DisplayNoteContents()
		{
			lbl_NoteName.Content = _currentNote.Title;

			DateTime currentTime = DateTime.Now;
			// A modification time in the future gives a negative span and so a negative day count.
			TimeSpan elapsedTime = currentTime.Subtract(_currentNote.dateModified);
			double totalDaysAgo = elapsedTime.TotalDays;
			// Convert.ToInt32 rounds to the nearest whole day, with halves going to the even
			// number, so 1.5 days shows as 2 and 2.5 days also shows as 2. Any DateTime span fits
			// in Int32 range.
			int daysModified = Convert.ToInt32(totalDaysAgo);

			// Only exactly 1 takes the singular form; 0 and negative counts read "Days Ago".
			if (daysModified == 1)
				lbl_DaysSinceModified.Content = daysModified.ToString() + " Day Ago";
			else
				lbl_DaysSinceModified.Content = daysModified.ToString() + " Days Ago";

			string formatShort = "MMM dd, yyyy";
			string dateString = _currentNote.dateModified.ToString(formatShort) + "     " + _currentNote.dateModified.ToString("t");
			lbl_DateModified.Content = dateString;

			SetNotesBody();
		}

		/// <summary>
		/// Sets the notes body from the note database. 
		/// Requires converting the string to multiline text, since notes can optionally have tags that
		/// don't always format properly, and we also need to make sure common tags are formatted correctly.
		/// </summary>
		public void SetNotesBody()
		{
			string plainText = RemoveHTMLTags(_currentNote.body);

			FlowDocument flowDoc = new FlowDocument();
			flowDoc.Blocks.Add(new Paragraph(new Run(plainText)));

			rtb_NotesBody.Document = flowDoc;
		}

		/// <summary>
		/// Line-breaking tags become CRLF before the generic pass strips every remaining tag. Only
		/// the exact lowercase forms "&lt;br&gt;" and "&lt;div&gt;" are matched, and the p rule
		/// needs at least one character after "p", so a bare "&lt;p&gt;" is stripped without a line
		/// break. Other entities stay encoded. A null text throws.
		/// </summary>
		public string RemoveHTMLTags(string text)
		{
			text = text.Replace("&nbsp;" , " ");
			text = text.Replace("<br>" , "\r\n");
			text = text.Replace("<div>" , "\r\n");

			Regex r0 = new Regex("<p[^>]+>");
			text = r0.Replace(text , "\r\n");

			Regex r1 = new Regex("<[^>]+>");
			return r1.Replace(text , string.Empty);
		}
	}

	/// <summary>
	/// Formats a note date for the grid; a null value or the MinValue and MaxValue placeholders
	/// show as blank.
	/// </summary>
	class NotesDateConverter : IValueConverter
	{
		public Object Convert(Object value , Type targetType , Object parameter , CultureInfo culture)
		{
			DateTime? thisDate = value as DateTime?;
			if (!thisDate.HasValue || !thisDate.HasValue)
			{
				return null;
			}

			if (thisDate.Value == DateTime.MinValue || thisDate.Value == DateTime.MaxValue)
				return null;

			// "t" gives the culture's short time, e.g. "Mar 05, 2012 3:07 PM".
			string formatShort = "MMM dd, yyyy";
			return thisDate.Value.ToString(formatShort) + " " + thisDate.Value.ToString("t");
		}

		public object ConvertBack(object value , Type targetType , object parameter , System.Globalization.CultureInfo culture)
		{
			throw new NotImplementedException();
		}
	}
}
