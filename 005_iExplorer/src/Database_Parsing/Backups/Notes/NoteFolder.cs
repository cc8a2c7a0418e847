/*
 * Abstract folder node that loads its notes from a NoteDbReader on demand and exposes them, with
 * change notifications, for binding. Populate loads at most once. Under a lock it moves the status
 * from Unloaded to Loading, then loads outside the lock, sorts by modification date with the
 * newest first, assigns Children and marks the folder Loaded. Parent is maintained by
 * NoteAccount's AddChild and RemoveChild. ChildrenCount is set independently and is not derived
 * from Children.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using iExplorer.Database_Parsing.Backups.Notes.DB_Reader;
using iExplorer.Database_Parsing.Backups.Notes.Notes;

namespace iExplorer.Database_Parsing.Backups.Notes {
    public abstract class NoteFolder : INotifyPropertyChanged {
        public enum Type {
            All = -1,
            Regular,
            Trash
        }
        
        private NoteAccount _parent;
        public NoteDbReader DBReader { get; }

        /// <summary>
        /// Starts as an empty list, so bindings see no notes rather than null before Populate runs.
        /// </summary>
        private IEnumerable<Note> _children = new List<Note>();
        private int _childrenCount;
        private LoadingStatus _populateStatus;
        
        public NoteFolder(NoteDbReader dbReader) {
            DBReader = dbReader;
        }

        public NoteAccount Parent {
            get => _parent;
            set {
                // NoteAccount does not override Equals, so this compares references.
                if (Equals(_parent, value)) {
                    return;
                }

                _parent = value;
                OnPropertyChanged(nameof(Parent));
            }
        }

        public virtual IEnumerable<Note> Children {
            get => _children;
            protected set {
                if (Equals(_children, value)) {
                    return;
                }
                _children = value;
                OnPropertyChanged(nameof(Children));
            }
        }

        public virtual int ChildrenCount {
            get => _childrenCount;
            set {
                if (_childrenCount == value) {
                    return;
                }
                _childrenCount = value;
                OnPropertyChanged(nameof(ChildrenCount));
            }
        }

        public LoadingStatus PopulateStatus {
            get => _populateStatus;
            set {
                if (_populateStatus == value) {
                    return;
                }
                _populateStatus = value;
                // IsPopulating depends on PopulateStatus, so it is announced alongside it.
                OnPropertyChanged(nameof(IsPopulating));
                OnPropertyChanged(nameof(PopulateStatus));
            }
        }

        public bool IsPopulating => PopulateStatus == LoadingStatus.Loading;


        public virtual void Populate() {
            // The lock guards only the check-and-set. A second concurrent caller returns at once
            // while the first is still loading, so returning from Populate does not mean Children
            // is filled; watch PopulateStatus instead.
            lock (this) {
                if (PopulateStatus != LoadingStatus.Unloaded) {
                    return;
                }
                PopulateStatus = LoadingStatus.Loading;
            }

            // If LoadNotesForFolder throws, the status stays Loading and later Populate calls
            // return immediately without retrying.
            var notes = DBReader.LoadNotesForFolder(this);
            // The comparison is reversed (b against a), which sorts in descending date order.
            notes.Sort((a, b) => b.DateModified.CompareTo(a.DateModified));
            Children = notes;
            
            PopulateStatus = LoadingStatus.Loaded;
        }

        
        public abstract long FolderID { get; }
        public abstract Type FolderType { get; }
        public abstract string DisplayName { get; }

        #region INotifyPropertyChanged Members
        [field:NonSerialized] public event PropertyChangedEventHandler PropertyChanged;

        public virtual void OnPropertyChanged(string propertyName) {
            var handler = PropertyChanged;
            if (handler != null) {
                var e = new PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }
        #endregion
    }
}
