/*
 * Abstract account node that owns a list of folders. AddChild and RemoveChild keep each folder's
 * Parent back-link in step and track which folder, if any, is the "All notes" folder.
 */
using System;
using System.Collections.Generic;

namespace iExplorer.Database_Parsing.Backups.Notes {
    public abstract class NoteAccount {
        public enum Type {
            Remote,
            Local
        }
        
        public NoteFolder AllNotesFolder { get; private set; }
        public IEnumerable<NoteFolder> Children => ChildrenList;
        private List<NoteFolder> ChildrenList { get; } = new List<NoteFolder>();


        public void AddChild(NoteFolder child) {
            ChildrenList.Add(child);
            // If more than one All-type folder is added, the last one added becomes
            // AllNotesFolder.
            if (child.FolderType == NoteFolder.Type.All) {
                AllNotesFolder = child;
            }

            child.Parent = this;
        }

        public void RemoveChild(NoteFolder child) {
            ChildrenList.Remove(child);
            // AllNotesFolder is cleared only when that exact folder is removed. Parent is reset
            // even if the child was not in the list.
            if (child == AllNotesFolder) {
                AllNotesFolder = null;
            }

            child.Parent = null;
        }
        
        public abstract long AccountID { get; }
        public abstract Type AccountType { get; }
        public abstract string DisplayName { get; }
        public abstract string SortName { get; }

        public override string ToString() {
            return DisplayName;
        }
    }
}
