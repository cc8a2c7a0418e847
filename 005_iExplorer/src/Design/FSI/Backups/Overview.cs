using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;

namespace iExplorer.Design.FSI.Backups
{
    /// <summary>
    /// Defines the fsi class.
    /// </summary>
    public class Overview : INotifyPropertyChanged
    {
        private List<IELocalBackupFSI> children;

        /// <summary>
        /// Gets the cache.
        /// </summary>
        /// <value>The cache.</value>
        private DictionaryCache Cache { get; } = new DictionaryCache();

        /// <summary>
        /// Initializes a new instance of the <see cref="Overview" /> class.
        /// </summary>
        public Overview()
        {
            // AvailableBackups is read on the next line, so the search paths are loaded first.
            MPDeviceBackup.LoadBackupsInBackupSearchPaths();
            var result = MPDeviceBackup.AvailableBackups.Values.Select(x => new IELocalBackupFSI(null, x)).ToList();
            // The newest-format and older-format backups are appended after the found ones, so
            // they always come last in the list.
            result.Add(new IELocalBackupFSI(null, Utils.LoadIOS10Backup(false, true)));
            result.Add(new IELocalBackupFSI(null, Utils.LoadIOS7Backup(false, true)));
            Children = result;
        }

        /// <summary>
        /// Gets or sets the children.
        /// </summary>
        /// <value>The children.</value>
        public List<IELocalBackupFSI> Children
        {
            get => children;
            set
            {
                // List does not override Equals, so this compares references: assigning the same
                // list again raises no event, and changes made inside the current list are never
                // announced.
                if (Equals(children, value))
                {
                    return;
                }

                children = value;
                OnPropertyChanged("Children");
            }
        }

        /// <summary>
        /// Occurs when a property value changes.
        /// </summary>
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Called when [property changed].
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        public virtual void OnPropertyChanged(string propertyName)
        {
            // The delegate is read once into a local, so a handler removed on another thread
            // between the null check and the call cannot cause a null reference.
            var handler = Volatile.Read(ref PropertyChanged);
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
