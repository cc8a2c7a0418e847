/*
 * Builds and searches an in-memory tree of backup entries, where each node is either a folder
 * holding children or a file pointing at a local copy. Slash-separated paths are split into names
 * and walked recursively. AddFileChildWithPath creates any missing folders and then the file node,
 * while ChildWithPath follows existing names and returns null at the first miss. File nodes
 * decrypt their local copy on first request into a temporary file, which is then cached.
 */
using System;
using System.Collections.Generic;
using System.IO;

using iExplorer.Utilities;
using iExplorer.Backup_Management.Encryption;

using TorriVo;

namespace iExplorer.Backup_Management {
    class MPDeviceBackupNode {
        // Storage
        string _domainName;
        /// <summary>
        /// Created only for folder nodes and stays null for file nodes.
        /// </summary>
        List<MPDeviceBackupNode> _children;
        bool _isFolder;
        string _name;
        string _localPath;
        byte[] _encryptionKey;
        BackupDecryptor _decryptor;

        // Cache
        string _decryptedFilePath;

        public MPDeviceBackupNode(string domain, string name, bool folder, string localPath,
            byte[] encryptionKey, BackupDecryptor decryptor) {
            _domainName = domain;
            _name = name;
            _isFolder = folder;
            _localPath = localPath;
            _encryptionKey = encryptionKey;
            _decryptor = decryptor;

            if (folder)
                _children = new List<MPDeviceBackupNode>();
        }

        public string DomainName {
            get { return _domainName; }
        }

        public MPDeviceBackupNode[] Children {
            // Returns a copy, so callers cannot add to or reorder the node's own list.
            get { return _children.ToArray(); }
        }

        public bool IsFolder {
            get { return _isFolder; }
        }

        public string Name {
            get { return _name; }
        }

        public string LocalPath {
            get { return _localPath; }
        }

        public byte[] EncryptionKey {
            get { return _encryptionKey; }
        }

        public long? FileLength {
            get {
                // A decrypted copy, once made, takes precedence over the encrypted local file;
                // folder nodes built by the path methods have no local path and give null.
                if (_decryptedFilePath != null)
                    return new FileInfo(_decryptedFilePath).Length;
                if (_localPath != null)
                    return new FileInfo(_localPath).Length;
                return null;
            }
        }


        public void AddChild(MPDeviceBackupNode child) {
            _children.Add(child);
        }

        public MPDeviceBackupNode ChildWithPath(string path) {
            if (path == "/")
                return this;

            // For example, "/Media/a.jpg" splits into "", "Media" and "a.jpg", and the leading
            // empty entry is dropped below; a trailing slash would leave an empty final name to
            // match.
            List<string> components = new List<string>(path.Split('/'));

            // Eliminate extra slash from the front of the path
            if (components[0] == "")
                components.RemoveAt(0);

            return _ChildWithPathComps(components);
        }

        public void AddFileChildWithPath(string path, string localFilePath,
            byte[] encryptionKey, BackupDecryptor decryptor) {
            if (path == "/")
                return;

            List<string> components = new List<string>(path.Split('/'));

            // Eliminate extra slash from the front of the path
            if (components[0] == "")
                components.RemoveAt(0);

            _AddChildForParents(components, localFilePath, encryptionKey, decryptor);
        }

        private MPDeviceBackupNode _ChildWithPathComps(List<string> components) {
            // Reached with an empty list when the path was empty, because "" splits into one empty
            // entry that is then removed.
            if (components.Count == 0)
                return null;

            string child = components[0];
            foreach (MPDeviceBackupNode node in _children)
                if (node.Name == child) {
                    // If this is the final node in the path, return it
                    if (components.Count == 1)
                        return node;

                    // The list is consumed in place, so the caller's list shrinks as the walk
                    // descends.
                    components.RemoveAt(0);
                    return node._ChildWithPathComps(components);
                }

            return null;
        }

        private void _AddChildForParents(List<string> ancestors, string localFilePath,
            byte[] encryptionKey, BackupDecryptor decryptor) {
            string child = ancestors[0];
            MPDeviceBackupNode childNode = null;

            // Does the child already exist?
            foreach (MPDeviceBackupNode c in _children)
                if (c.Name == child) {
                    childNode = c;
                    break;
                }

            // More than one remaining name means this one is a folder, and the last name is the
            // file.
            bool createFolderNode = ancestors.Count > 1;
            // An existing node with the same name is reused unchanged, so adding the same file
            // path again keeps its first local path, key and decryptor.
            if (childNode == null) {
                // Create this next ancestor folder if it's not last in the path
                // Otherwise, it's the file itself
                string pathIfFile = null;
                if (createFolderNode == false)
                    pathIfFile = localFilePath;
                // The domain comes from the parent, and the key and decryptor are stored on
                // intermediate folder nodes as well as on the file.
                childNode = new MPDeviceBackupNode(_domainName, child, createFolderNode, pathIfFile,
                    encryptionKey, decryptor);

                _children.Add(childNode);
            }
            
            // Recurse to the next level if we have additional path components
            if (createFolderNode) {
                ancestors.RemoveAt(0);
                childNode._AddChildForParents(ancestors, localFilePath, encryptionKey, decryptor);
            }
        }

        public string DecryptedFilePath {
            get {
                // Nodes without a key are never decrypted and return null here.
                if (_decryptedFilePath == null && _encryptionKey != null) {
                    // Create a temporary file path for the decrypted copy
                    string decryptTarget = MPUtilities.ReturnTempFilePath(MPUtilities.getFileExtension(Name));
                    try {
                        _decryptor.DecryptItem(_localPath, _encryptionKey, decryptTarget);
                    } catch (Exception e) {
                        LogViewer.LogEvent(e.Message);
                        // The cache stays null, so the next access tries to decrypt again.
                        return null;
                    }
                    _decryptedFilePath = decryptTarget;
                }
                return _decryptedFilePath;
            }
        }
    }
}
