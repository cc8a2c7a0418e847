/*
 * A dialog that asks for the password of locked notes before an export and reports the user's
 * choice through a task. The constructor opens it by setting IsOpen. Each button handler closes it
 * and completes CompletionSource exactly once, so callers await PasswordVerificationTask instead
 * of handling events. A wrong password leaves the dialog open with an error shown and the field
 * reselected.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.Notes.Notes;
using iExplorer.Main_Window.Special_Views.Backup.Notes;

namespace iExplorer.Main_Window.Special_Views.Backup.Notes {

	public partial class PasswordEntryDialog : UserControl, INotifyPropertyChanged {
		/// <summary>
		/// ExportAll follows a verified password, ExportNonLocked skips the locked notes, and
		/// CancelExport aborts.
		/// </summary>
		public enum Result {
			ExportAll,
			ExportNonLocked,
			CancelExport
		}

		private IOS9Note n;
		private IOS9Note Note {
			get => n;
			set {
				if (Equals(n, value)) return;
				n = value;
				OnPropertyChanged(nameof(Note));
			}
		}

		private bool allNotesLocked;
		public bool AllNotesLocked {
			get => allNotesLocked;
			set {
				if (allNotesLocked == value) return;
				allNotesLocked = value;
				OnPropertyChanged(nameof(AllNotesLocked));
			}
		}

		/// <summary>
		/// The task completes only when a handler calls SetResult. A second SetResult on the same
		/// source would throw InvalidOperationException, which is why each path also closes the
		/// dialog.
		/// </summary>
		public Task<Result> PasswordVerificationTask => CompletionSource.Task;

		private TaskCompletionSource<Result> CompletionSource { get; } = new TaskCompletionSource<Result>();

		private bool idOpen;
		public bool IsOpen {
			get => idOpen;
			set {
				if (idOpen == value) return;
				idOpen = value;
				OnPropertyChanged(nameof(IsOpen));
			}
		}

		public PasswordEntryDialog(IOS9Note note, bool allLocked) {
			InitializeComponent();

			Note = note;
			AllNotesLocked = allLocked;
			IsOpen = true;
		}


		private void btnCancel_Click(object sender, RoutedEventArgs e) {
			IsOpen = false;
			CompletionSource.SetResult(Result.CancelExport);
		}

		private void btnUnlockNotes_Click(object sender, RoutedEventArgs e) {
			// The password is checked as its UTF-8 bytes, using the note's own decryptor against
			// that same note.
			if (Note.Decryptor.VerifyPassword(Encoding.UTF8.GetBytes(pbLockedNote.Password), Note)) {
				IsOpen = false;
				CompletionSource.SetResult(Result.ExportAll);
			} else {
				tbInvalidPassword.Visibility = Visibility.Visible;
				// Reselecting and focusing lets the user type a new attempt straight over the
				// wrong one.
				pbLockedNote.SelectAll();
				pbLockedNote.Focus();
			}
		}

		private void pbLockedNote_PasswordChanged(object sender, RoutedEventArgs e) {
			// Any edit hides the stale error message until the next failed attempt.
			tbInvalidPassword.Visibility = Visibility.Hidden;
		}

		private void btnExportOther_Click(object sender, RoutedEventArgs e) {
			IsOpen = false;
			CompletionSource.SetResult(Result.ExportNonLocked);
		}

		[field: NonSerialized]
		public event PropertyChangedEventHandler PropertyChanged;

		public virtual void OnPropertyChanged(string propertyName) {
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
