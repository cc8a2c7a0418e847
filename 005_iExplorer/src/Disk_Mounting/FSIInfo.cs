/*
 * Builds an in-memory snapshot tree from a FileSystemItem hierarchy, recording each node's name,
 * modification time and directory flag. The constructor recurses through the whole subtree and
 * refreshes device-path items first. The tree can then be edited in place by path with
 * AddDescendant, RemoveDescendant and Refresh. CompareInfoTrees walks an old and a new snapshot
 * and reports Added, Deleted and Modified nodes through a callback. The root always has an empty
 * name, so paths given to GetNode must start with a separator.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace iExplorer.Disk_Mounting
{
    public class FSIInfo
    {
        public FSIInfo Parent { get; private set; }
        public string Name
        {
            get { return _name; }
            private set
            {
                // The root's name is forced to "". As a result, "\a\b" splits into "" and "a\b",
                // and the first part matches the root.
                _name = (Parent == null) ? "" : value;
            }
        }
        public string FullPath
        {
            get
            {
                // The root's path is the bare separator, so a root child "a" has the full path
                // "\a".
                if (Parent == null)
                    return Path.DirectorySeparatorChar.ToString();
                return Path.Combine(Parent.FullPath, Name);
            }
        }
        public DateTime? LastModified { get; private set; }
        public bool IsDirectory { get; private set; }
        public List<FSIInfo> Children { get; private set; }

        private string _name;

        public FSIInfo(FileSystemItem fsi, FSIInfo parent)
        {
            var devFSI = fsi as IEDevicePathFSI;
            if (devFSI != null)
            {
                // Device items reload their path info, and directories their children, so the
                // snapshot reflects current values. Construction cost grows with the number of
                // descendants.
                devFSI.RefreshPathInfo();
                if(devFSI.IsDirectory)
                    devFSI.RefreshChildren();
            }

            Parent = parent;
            Name = fsi.DisplayName;
            IsDirectory = fsi.IsDirectory;
            LastModified = fsi.DateModified;
            Children = new List<FSIInfo>();
            if (fsi.Children != null)
            {
                foreach(var c in fsi.Children)
                {
                    Children.Add(new FSIInfo(c, this));
                }
            }
        }

        private FSIInfo GetNode(string relativePath)
        {
            // Splits at the first separator of either kind into at most two parts.
            var components = relativePath.Split(new char[] { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar }, 2);
            // A trailing separator, as in "a\", counts as the end of the path.
            if (components.Length == 1 || components[1] == "")
            {
                if (components[0] != Name)
                    return null;
                return this;
            }
            if (components[0] != Name)
                return null;
            // The search is depth-first and returns the first child that resolves the rest of the
            // path.
            foreach(var child in Children)
            {
                var node = child.GetNode(components[1]);
                if(node !=null)
                    return node;
            }
            return null;
        }

        /// <summary>
        /// Only the name and time are updated. IsDirectory and Children keep their snapshot values.
        /// </summary>
        public void Refresh(FileSystemItem fsi)
        {
            Name = fsi.DisplayName;
            LastModified = fsi.DateModified;
        }

        public void AddDescendant(FileSystemItem fsi, string path)
        {
            // For example, "\a\b.txt" gives the parent path "\a". If that parent is not in the
            // tree, nothing is added.
            var parentNode = GetNode(Path.GetDirectoryName(path));
            if (parentNode != null)
            {
                // The new node is built with the constructor, so its whole subtree is snapshotted
                // too.
                parentNode.Children.Add(new FSIInfo(fsi, parentNode));
            }
        }

        public void RemoveDescendant(string path)
        {
            var node = GetNode(path);
            if (node != null)
            {
                // Only the node's link in its parent's Children is cut; the node and its subtree
                // are left as they were.
                node.Parent.Children.Remove(node);
            }
        }

        public enum ChangeType
        {
            Added,
            Deleted,
            Modified
        }
        public delegate void ChangeCallback(FSIInfo fsiInfo, ChangeType change);

        /// <summary>
        /// A file is compared by timestamp only, and the new node is reported as Modified.
        /// Directory children are paired by Name, and each pair recurses. Unmatched old children
        /// are reported Deleted with the old node, and leftover new children are reported Added
        /// with the new node. For example, old {a, b} against new {b, c} recurses into b, deletes a
        /// and adds c. A subtree that was added or deleted is reported once, at its top.
        /// </summary>
        public static void CompareInfoTrees(FSIInfo oldTree, FSIInfo newTree, ChangeCallback callback)
        {
            if (oldTree == null || newTree == null)
                return;
            if (!oldTree.IsDirectory)
            {
                if (oldTree.LastModified != newTree.LastModified)
                {
                    callback.Invoke(newTree, ChangeType.Modified);
                }
                return;
            }
            // This is a copy, so matched children can be removed from it without changing
            // newTree.Children.
            var addedChildren = new List<FSIInfo>(newTree.Children);
            foreach(var child in oldTree.Children)
            {
                FSIInfo sameChild = null;
                foreach(var newChild in addedChildren)
                {
                    if (child.Name == newChild.Name)
                    {
                        sameChild = newChild;
                        CompareInfoTrees(child, newChild, callback);
                        break;
                    }
                }
                if (sameChild != null)
                {
                    addedChildren.Remove(sameChild);
                }
                else
                {
                    callback.Invoke(child, ChangeType.Deleted);
                }
            }
            foreach(var added in addedChildren)
            {
                callback.Invoke(added, ChangeType.Added);
            }
        }
    }
}
