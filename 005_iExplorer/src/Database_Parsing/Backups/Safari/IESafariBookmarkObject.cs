/*
 * Holds one node of a Safari bookmark or history tree: either a folder with a child list or a leaf
 * whose URL may come from an attached history entry. Each setter skips equal values, then raises
 * PropertyChanged for the property and for the computed display properties built on it, so bound
 * views refresh. Folders are read through filtered child views, a recursive bookmark list and a
 * depth-first search by row ID. The two history group fields hold the day offset and the span in
 * days that a date folder covers.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace iExplorer.Database_Parsing.Backups.Safari {
    public class IESafariBookmarkObject : INotifyPropertyChanged {
        private bool _isFolder;
        private string _name;
        private string _url;
        private uint _rowID;
        private List<IESafariBookmarkObject> _children;

        private IESafariHistoryObject _historyObj;

        private int _historyGroupDaysAgo;
        private int _historyGroupDuration;

        public bool IsFolder { get => _isFolder; set { if (_isFolder == value) return; _isFolder = value; OnPropertyChanged("IsFolder"); } }
        /// <summary>
        /// Name also feeds DisplayName, so both notices are raised; Url likewise feeds URL and
        /// DisplayName.
        /// </summary>
        public string Name { get => _name; set { if (string.Equals(_name,value,StringComparison.Ordinal)) return; _name = value; OnPropertyChanged("DisplayName"); OnPropertyChanged("Name"); } }
        public string Url { get => _url; set { if (string.Equals(_url,value,StringComparison.Ordinal)) return; _url = value; OnPropertyChanged("URL"); OnPropertyChanged("DisplayName"); OnPropertyChanged("Url"); } }
        public uint RowID { get => _rowID; set { if (_rowID == value) return; _rowID = value; OnPropertyChanged("RowID"); } }
        /// <summary>
        /// Only replacing the list raises notices. Adding to the existing list, as the parsers do,
        /// raises none.
        /// </summary>
        public List<IESafariBookmarkObject> Children { get => _children; set {
                if (Equals(_children, value)) return;
                _children = value;
                OnPropertyChanged("ChildDirectories");
                OnPropertyChanged("ChildBookmarksRecursive");
                OnPropertyChanged("ChildBookmarks");
                OnPropertyChanged("Children");
            } }
        public IEnumerable<IESafariBookmarkObject> ChildDirectories => Children?.Where(x => x.IsFolder);
        public IEnumerable<IESafariBookmarkObject> ChildBookmarks => Children?.Where(x => x.IsFolder == false);
        /// <summary>
        /// Collects depth first: the node's direct bookmarks come first, then each subfolder's
        /// bookmarks in child order.
        /// </summary>
        public IEnumerable<IESafariBookmarkObject> ChildBookmarksRecursive {
            get {
                var rtn = ChildBookmarks.ToList();
                ChildDirectories?.ForEach(x => {
                    rtn.AddRange(x.ChildBookmarksRecursive);
                });
                return rtn;
            }
        }
        
        /// <summary>
        /// An attached history entry takes over URL and supplies Visits and DateVisited, so every
        /// binding on those values is notified.
        /// </summary>
        public IESafariHistoryObject HistoryObj { get => _historyObj; set {
                if (Equals(_historyObj, value)) return;
                _historyObj = value;
                OnPropertyChanged("URL");
                OnPropertyChanged("DisplayName");
                OnPropertyChanged("Visits");
                OnPropertyChanged("VisitsString");
                OnPropertyChanged("DateVisited");
                OnPropertyChanged("HistoryObj");
            } }

        public int HistoryGroupDaysAgo { get => _historyGroupDaysAgo; set { if (_historyGroupDaysAgo == value) return; _historyGroupDaysAgo = value; OnPropertyChanged("HistoryGroupDaysAgo"); } }
        public int HistoryGroupDuration { get => _historyGroupDuration; set { if (_historyGroupDuration == value) return; _historyGroupDuration = value; OnPropertyChanged("HistoryGroupDuration"); } }

        /// <summary>
        /// Only folders get a child list; a leaf's Children stays null, and so do its
        /// ChildDirectories and ChildBookmarks.
        /// </summary>
        public IESafariBookmarkObject(string name, bool isFolder, uint rowID)
        {
            Name = name;
            IsFolder = isFolder;
            RowID = rowID;
            if (isFolder)
            {
                Children = new List<IESafariBookmarkObject>();
            }
        }

        /****** UI BINDING REDIRECTION VARS ******/
        public string DisplayName => string.IsNullOrWhiteSpace(Name) ? URL : Name;
        /// <summary>
        /// The history entry's url wins; the bookmark's own Url is used only when there is no
        /// history entry or its url is null.
        /// </summary>
        public string URL => HistoryObj?.url ?? Url;
        /// <summary>
        /// Without a history entry, Visits is -1, and VisitsString is then null, so no count is
        /// shown.
        /// </summary>
        public int Visits => HistoryObj?.visitCount ?? -1;
        public string VisitsString => Visits > 0 ? Visits.ToString() : null;
        public DateTime? DateVisited => HistoryObj?.lastVisitedDate;
        
        /******* STATIC METHODS ******/
        public static IESafariBookmarkObject bookmarkObjWithRowID(uint rowID, IESafariBookmarkObject rootNode)
        {
            if (rootNode.RowID == rowID) return rootNode;
            if (rootNode.IsFolder)
            {
                foreach (var child in rootNode.Children)
                {
                    var rtn = bookmarkObjWithRowID(rowID, child);
                    if (rtn != null) return rtn;
                }
            }
            return null;
        }

        /// <summary>
        /// A blank filter matches everything. The search is case-insensitive and looks at Name and
        /// at URL, the history entry's or the bookmark's, as the list shows it.
        /// </summary>
        public virtual bool MatchesFilterText(string filterText) => string.IsNullOrWhiteSpace(filterText) || Name?.Contains(filterText, StringComparison.OrdinalIgnoreCase) == true || URL?.Contains(filterText, StringComparison.OrdinalIgnoreCase) == true;

        private bool _isSelectedInNavbar;
        public bool IsSelectedInNavbar { get => _isSelectedInNavbar; set { if (_isSelectedInNavbar == value) return; _isSelectedInNavbar = value; OnPropertyChanged("IsSelectedInNavbar"); } }

        // INotifyPropertyChanged Interface
        [NonSerialized]
        private PropertyChangedEventHandler propertyChanged;
        public event PropertyChangedEventHandler PropertyChanged { add { this.propertyChanged += value; } remove { this.propertyChanged -= value; } }
        public virtual void OnPropertyChanged(string propertyName)
        {
            // The delegate is read once into a local, so a handler removed between the null check
            // and the call cannot cause a null invocation.
            var handler = this.propertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
