/*
 * Holds one directory listing for the mounted disk. The constructor takes a snapshot of the
 * parent's mounted children filtered by a case-insensitive wildcard mask, and GetNextFileInfo
 * hands them out one at a time through a cursor.
 */
using iExplorer.Utilities;
using System.Collections.Generic;
using System.Linq;

namespace iExplorer.Disk_Mounting
{
    public class DirectoryEnumerationContext
    {
        public List<FileSystemItem> Children;
        public int CurrentIndex { get; set; }
        public FileSystemItem ParentFSI { get; }
        public string Mask { get; }
        public DirectoryEnumerationContext(FileSystemItem fsi, string mask)
        {
            ParentFSI = fsi;
            // A null mask becomes "". The mask is lowercased to match the lowercased paths
            // compared below.
            Mask = mask?.ToLower() ?? "";
            // Waits for any pending child load so that MountedChildren is complete before the
            // snapshot is taken.
            fsi.LoadChildrenTask?.StartAndWait(false);
            var matchableList = fsi.MountedChildren;
            // An empty mask or "*" keeps every child. Any other mask is matched against each
            // child's lowercased MountedRelativePath.
            matchableList = ((Mask?.Length ?? 0) == 0 || Mask == "*") ? matchableList : matchableList.Where(x => x.MountedRelativePath.ToLower().CompareWildcard(Mask));
            // The list is fixed here, so later changes to the parent do not show in this
            // enumeration.
            Children = matchableList.ToList();
        }

        public FileSystemItem GetNextFileInfo()
        {
            // Returns null once the list is exhausted, or when the parent is not a directory.
            // Otherwise it returns the current child and advances the index.
            if (!ParentFSI.IsDirectory || CurrentIndex >= Children.Count)
                return null;
            return Children[CurrentIndex++];
        }
    }
}
