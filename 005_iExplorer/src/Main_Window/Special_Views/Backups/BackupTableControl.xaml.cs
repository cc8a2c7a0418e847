/*
 * Shows the backups under a backup-access item as a table, newest first. Loading an item fills
 * Backups from the item's children and raises PropertyChanged for binding. A row's button opens
 * that backup's folder in Explorer, and double-clicking a selected row hands that backup to the
 * active main window.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace iExplorer.Main_Window.Special_Views.Backups {
    /// <summary>
    /// Interaction logic for BackupTableControl.xaml
    /// </summary>
    internal partial class BackupTableControl : IECenterViewAreaUserControl, INotifyPropertyChanged
    {
        private IEnumerable<IELocalBackupFSI> _backups;
        public IEnumerable<IELocalBackupFSI> Backups {
            get { return _backups; }
            set {
                // OrderByDescending is lazy, so the sort and the children's casts run again each
                // time the sequence is enumerated. A null value throws here.
                _backups = value.OrderByDescending(backup => backup.BackupDate);
                OnPropertyChanged("Backups");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public BackupTableControl(IETabItemControl tabCtrl) {
            InitializeComponent();
        }

        public override void StartLoading(IEFileSystemItem fsi, SetLoadingMessageDelegate messsageDelegate, LoadingCompleteDelegate completionDelegate) {
            var backupAccessFSI = (IEBackupAccessFSI)fsi;
            // Every child must be an IELocalBackupFSI, or the cast fails once the list is
            // enumerated.
            Backups = fsi.Children.Select(f => (IELocalBackupFSI)f);
            completionDelegate(true);
        }

        // The tab hands its item on here (nothing calls StartLoading): the table lists its backups.
        public override void SetCurrentParentFSI(IEFileSystemItem fsi) { StartLoading(fsi, null, delegate { }); }

        private void btnReveal_Click(object sender, RoutedEventArgs e) {
            // The button's DataContext is its row's backup. If the folder no longer exists, the
            // click does nothing.
            if (((FrameworkElement)sender).DataContext is IELocalBackupFSI backup && Directory.Exists(backup.Backup.FullPath)) {
                Process.Start("explorer.exe", backup.Backup.FullPath);
            }
        }

        private void dgBackups_RowDoubleClick(object sender, MouseButtonEventArgs e) {
            // This gets fired whether we actually double clicked a row or double clicked an existing selection. Check for actual selection first
            if (sender is DataGridRow row && row.IsSelected) {
                var centerWindow = IEMainWindow.ActiveWindow;
                // The row's DataContext is its backup, which becomes the main window's selected
                // directory.
                centerWindow.SelectedFSIDirectory = (IEBackupFSI)row.DataContext;
            }
        }
        protected virtual void OnPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
