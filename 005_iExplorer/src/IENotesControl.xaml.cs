/*
 * Shows a notes database as folders, then the notes in a chosen folder, then the chosen note's
 * content as a FlowDocument, with a password card for locked notes and export commands. On a
 * folder selection change, a background "Loading notes" task populates CurrentFolder and then
 * selects its first note. Setting CurrentNote refreshes the export caption and unlock-card flag
 * and calls ActivateNote, which loads the note and parses its serialized XAML on the viewer's
 * dispatcher. The unlock button verifies the typed password in a task and re-runs ActivateNote on
 * success. A static field holds the newest instance so that building a new one first clears the
 * previous one's viewer bindings.
 */
using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Markup;
using iExplorer.Database_Parsing.Backups.Notes;
using iExplorer.Database_Parsing.Backups.Notes.Notes;
using iExplorer.Lib;
using iExplorer.Tasks;
using iExplorer.Tasks.UserActionTasks.Notes;
using iExplorer.Utilities;
using iExplorer.Utilities.Alert;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IENotesControl.xaml
    /// </summary>
    public partial class IENotesControl : IECenterViewAreaUserControl, IComponentConnector
    {
        private FileSystemItem _currentParentFSI;
        public override FileSystemItem CurrentParentFSI
        {
            get => _currentParentFSI;
            set
            {
                // Reassigning the same item does not re-derive NotesFSI or clear the password box.
                if (Equals(value, _currentParentFSI))
                    return;

                _currentParentFSI = value;
                // This runs once during base construction, before InitializeComponent, which is
                // why OnCurrentParentFSIChanged reaches pbLockedNote through ?. .
                OnCurrentParentFSIChanged();
                OnPropertyChanged(nameof(CurrentParentFSI));
            }
        }

        private string _filterText;
        public override string FilterText
        {
            get => _filterText;
            set
            {
                if (string.Equals(_filterText, value, StringComparison.Ordinal))
                    return;

                _filterText = value;
                // The override of OnFilterTextChanged is empty, so here a search only updates
                // FilterText.
                OnFilterTextChanged();
                OnPropertyChanged(nameof(FilterText));
            }
        }

        private IEFSINotesRoot _notesFSI;
        public IEFSINotesRoot NotesFSI
        {
            get => _notesFSI;
            set
            {
                if (Equals(_notesFSI, value))
                    return;

                _notesFSI = value;
                // Folders has no backing field and is derived from NotesFSI, so it is announced
                // with it.
                OnPropertyChanged(nameof(NotesFSI));
                OnPropertyChanged(nameof(Folders));
            }
        }
        // The folders list binds here: the root holds its database in a field, which a binding can't read.
        public System.Collections.Generic.IEnumerable<NoteFolder> Folders => NotesFSI?.NotesDatabase?.Folders;

        public override string SearchBoxPlaceholderText => "Search Selected Note";
        public override bool SearchEnabled => true;

        private NoteFolder _currentFolder;
        public NoteFolder CurrentFolder
        {
            get => _currentFolder;
            set
            {
                if (Equals(_currentFolder, value))
                    return;

                _currentFolder = value;
                OnPropertyChanged(nameof(ExportMenuFolderText));
                OnPropertyChanged(nameof(CurrentFolder));
            }
        }

        private Note _currentNote;
        public Note CurrentNote
        {
            get => _currentNote;
            set
            {
                if (Equals(_currentNote, value))
                    return;

                _currentNote = value;
                OnPropertyChanged(nameof(ExportMenuNoteText));
                // ShowsUnlockNoteCard is announced before OnCurrentNoteChanged, and ActivateNote
                // reads the same flag to decide whether to load content.
                OnPropertyChanged(nameof(ShowsUnlockNoteCard));
                OnCurrentNoteChanged();
                OnPropertyChanged(nameof(CurrentNote));
            }
        }

        public string ExportMenuNoteText => $"Export Note{CurrentNote?.Title.ToQuotedOrEmpty()}";
        public string ExportMenuFolderText => $"Export Folder{CurrentFolder?.DisplayName.ToQuotedOrEmpty()}";

        private void OnCurrentNoteChanged()
        {
            ActivateNote();
        }

        /// <summary>
        /// Holds the most recently constructed instance; the constructor uses it to reach the one
        /// being replaced.
        /// </summary>
        public static IENotesControl CurrentNotesControl;
        public IENotesControl()
        {
            InitializeComponent();

            // The old instance's viewer bindings are cleared before this instance takes its place.
            CurrentNotesControl?.ClearBindings();
            CurrentNotesControl = this;
        }

        public override void OnCurrentParentFSIChanged()
        {
            NotesFSI = CurrentParentFSI as IEFSINotesRoot;

            try
            {
                // Clears any password typed for a previous item; an exception is reported to
                // BugTracker instead of escaping the property setter.
                pbLockedNote?.Clear();
            }
            catch (Exception e)
            {
                BugTracker.CaptureException(e);
            }
        }

        private void dgFolders_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Nothing is loaded while no folder is current.
            if (CurrentFolder == null)
                return;

            // Populate runs as a background task. The continuation sets CurrentNote, and
            // ActivateNote sends its viewer changes through the viewer's Dispatcher, so that work
            // can start from here.
            IETask.StartNew("Loading notes", CurrentFolder.Populate)
                .Task.ContinueWith(t2 =>
                {
                    // Null when the folder has no notes, which hides the viewer and clears the
                    // note caption.
                    CurrentNote = CurrentFolder?.Children?.FirstOrDefault();
                });
        }
        private void dgNotes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }

        private void ActivateNote()
        {
            // The viewer is hidden first so the previous note's content is not seen while the new
            // one loads.
            fdsvNote?.Dispatcher.BeginInvoke((Action)(() =>
            {
                fdsvNote.Visibility = Visibility.Hidden;
            }));

            // Captured so the queued viewer update uses this note even if CurrentNote changes
            // before it runs.
            var note = CurrentNote;
            // A locked note is read once its password is given (the unlock card covers it until then).
            if (ShowsUnlockNoteCard) return;
            // Content loads on the calling thread, before the viewer update is queued.
            note?.LoadNoteContent();

            fdsvNote?.Dispatcher.BeginInvoke((Action) (() =>
            {
                // With no serialized content the viewer stays hidden.
                if (note?.SerializedNote == null)
                    return;

                // A parsed root that is not a FlowDocument becomes null, and the viewer is then
                // shown with no document.
                var doc = XamlReader.Parse(note.SerializedNote) as FlowDocument;
                if (doc != null)
                {
                    note.AttachHandlerToHyperlinks(doc);
                    // Page width is capped at 500 device-independent units.
                    doc.MaxPageWidth = 500;
                }

                fdsvNote.Document = doc;
                fdsvNote.Visibility = Visibility.Visible;
            }));
        }

        private bool _isUnlockingNote;
        public bool IsUnlockingNote
        {
            get => _isUnlockingNote;
            set
            {
                if (_isUnlockingNote == value) return;
                _isUnlockingNote = value;
                OnPropertyChanged(nameof(IsUnlockingNote));
            }
        }
        /// <summary>
        /// True only for a current, encrypted note whose decryptor has no valid key; an unencrypted
        /// note or a null CurrentNote gives false.
        /// </summary>
        public bool ShowsUnlockNoteCard => CurrentNote != null && CurrentNote.IsEncrypted && CurrentNote.Decryptor.HasValidKey == false;
        private async void btnViewLockedNote_Click(object sender, RoutedEventArgs e)
        {
            // Unlocking uses the first selected row of the notes grid, not CurrentNote, so nothing
            // happens with no selection.
            if (dgNotes.SelectedItems.Count == 0)
                return;

            IsUnlockingNote = true;

            var note = (IOS9Note) dgNotes.SelectedItems[0];
            // Verification runs as a task and is awaited, so the UI stays responsive while
            // IsUnlockingNote is true.
            var success = await (Task<bool>) IETask.StartNew("Verifying password", new Task<bool>(() =>
            {
                // The typed password is passed as UTF-8 bytes along with the note.
                return note.Decryptor.VerifyPassword(Encoding.UTF8.GetBytes(pbLockedNote.Password), note);
            })).Task;

            IsUnlockingNote = false;
            
            if (success)
            {
                // On success ActivateNote runs again, and the card flag is re-announced so
                // bindings re-read it.
                ActivateNote();
                OnPropertyChanged(nameof(ShowsUnlockNoteCard));
            }
            else
            {
                // On failure the error shows and the password is selected, so typing replaces it;
                // pbLockedNote_PasswordChanged then hides the error again.
                ShowsInvalidPasswordError = true;

                pbLockedNote.SelectAll();
                pbLockedNote.Focus();
            }
        }

        private bool _showsInvalidPasswordError;
        public bool ShowsInvalidPasswordError
        {
            get => _showsInvalidPasswordError;
            set
            {
                if (_showsInvalidPasswordError == value) return;
                _showsInvalidPasswordError = value;
                OnPropertyChanged(nameof(ShowsInvalidPasswordError));
            }
        }

        private void pbLockedNote_PasswordChanged(object sender, RoutedEventArgs e)
        {
            ShowsInvalidPasswordError = false;
        }

        private void btnExportSelectedNote_Click(object sender, RoutedEventArgs e)
        {
            UserActionExportNotes.ExportNote(dgNotes.SelectedItem as Note, UserActionExportNotes.NoteExportTypeWithString((sender as MenuItem)?.Tag as string));
        }
        private void btnExportAll_Click(object sender, RoutedEventArgs e)
        {
            // With a missing root, database or account list, an alert is shown and no export
            // starts.
            if (NotesFSI?.NotesDatabase?.Accounts == null)
            {
                Alert.Show("Notes Export", "iExplorer could not find any notes to export.");
                return;
            }

            UserActionExportNotes.ExportAccounts(NotesFSI.NotesDatabase.Accounts.ToList(), UserActionExportNotes.NoteExportTypeWithString((sender as MenuItem)?.Tag as string));
        }
        private void btnExportSelectedFolder_Click(object sender, RoutedEventArgs e)
        {
            UserActionExportNotes.ExportFolder(dgFolders.SelectedItem as NoteFolder, UserActionExportNotes.NoteExportTypeWithString((sender as MenuItem)?.Tag as string));
        }

        /// <summary>
        /// Left empty so that search text does not start the base ItemFilter in this view.
        /// </summary>
        public override void OnFilterTextChanged()
        {

        }

        // The load that parses the notes database ends here: the folders read from it are read again.
        protected override void FileSystemItem_ActiveFSIChildrenChanged(object sender, EventArgs e)
        {
            // The base call re-points the filter at the sender's children before Folders is
            // re-announced.
            base.FileSystemItem_ActiveFSIChildrenChanged(sender, e);
            OnPropertyChanged(nameof(Folders));
        }

        public void ClearBindings()
        {
            // Removes every binding on this instance's note viewer.
            BindingOperations.ClearAllBindings(fdsvNote);
        }
    }
}
