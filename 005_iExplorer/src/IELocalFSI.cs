/*
 * Represents one file or folder on the local disk as a FileSystemItem node. The constructor turns
 * a root path or a child name into FullLocalPath and reads the disk to decide whether the node is
 * a file or a folder. _RefreshChildren keeps the existing child nodes that are still on disk and
 * creates nodes for new paths. DateModified and FileLength are stored in Cache under fixed keys,
 * and a refresh clears those keys on the children it keeps. Copy, new folder, move and delete
 * change the disk first and then update Children or refresh the affected parents.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.File_System_Item.Photos.FSIs;
using iExplorer.Tasks;
using iExplorer.Utilities;

// ReSharper disable once CheckNamespace
namespace iExplorer
{
	public class IELocalFSI : FileSystemItem
	{
		public string FullLocalPath { get; }

		/// <summary>
		/// For a root, pathName is already a full path. For a child, pathName is a bare name joined
		/// to the parent's FullLocalPath, so the parent must be an IELocalFSI or the cast throws.
		/// For example, parent "C:\Users" with "docs" gives "C:\Users\docs" and RelativePath
		/// "docs".
		/// </summary>
		public IELocalFSI(FileSystemItem parent, string pathName, bool isRoot, bool addToHash = true) : base(parent, FSItemType.LocalPath, addToHash)
		{
			if (isRoot)
			{
				FullLocalPath = pathName;

				// A drive root such as "C:\" is its own path root, so it is kept whole; a root
				// bookmark "C:\Users\docs" gets RelativePath "docs".
				if (Path.GetPathRoot(pathName) == pathName)
				{
					RelativePath = pathName; // don't double slash, but not trim as that removes the first '/'!
				}
				else
				{
					RelativePath = Path.GetFileName(pathName);
				}
			}
			else
			{
				FullLocalPath = Path.Combine(((IELocalFSI)parent).FullLocalPath, pathName);
				RelativePath = pathName;
			}

			// Only a drive root takes its display name from DirectoryInfo; every other node shows
			// RelativePath.
			if (Path.GetPathRoot(pathName) == pathName) // only local root should ever trigger this
			{
				_displayName = new DirectoryInfo(pathName).Name.Remove(@"\");
			}
			else
			{
				_displayName = RelativePath;
			}

			// File.GetAttributes throws when the path does not exist, so a node can only be built
			// for an existing file or folder.
			var isDir = (File.GetAttributes(FullLocalPath) & FileAttributes.Directory) == FileAttributes.Directory;
			setupAsFileOrFolder(isDir);
		}

		/// <summary>
		/// File.Exists is false for folders, so folders and vanished files report null.
		/// </summary>
		public override string CachedFilePath => File.Exists(FullLocalPath) ? FullLocalPath : null;
		public override bool CachedFilePathIsLoaded => true;

		#region Backend Populate

		//it is possible to make this async, but not at this time.
		internal override List<FileSystemItem> _RefreshChildren()
		{
			var childNames = new List<string>();
			// Both calls return full paths, which are then matched against each child's FullPath
			// (FullLocalPath). Folders are listed before files.
			childNames.AddRange(Directory.GetDirectories(FullLocalPath));
			childNames.AddRange(Directory.GetFiles(FullLocalPath));

			var origNameList = Children.Select(x => x.FullPath);

			// These are disk paths that have no node yet. The match uses ordinal, case-sensitive
			// string equality.
			var childrenNameDidntExist = childNames.Where(x => !origNameList.Contains(x)); //ex: childname does not exist for ".iTunes Artwork" relativePath

			var fsisInCollection = Children.Where(x => childNames.Contains(x.FullPath)).ToList(); //Macintosh HD now exists and childname matches relativeName
			// Kept children read their date and size from disk again (each is cached at its first read).
			foreach (var kept in fsisInCollection.OfType<IELocalFSI>())
			{
				kept.Cache.Remove("iExplorer.IELocalFSI.DateModified");
				kept.Cache.Remove("iExplorer.IELocalFSI.FileLength");
			}

			// Each path is checked again before a node is built, because the constructor throws on
			// a path that has gone since the listing. The hash-table flag is passed on from this
			// node.
			var newFSIs = childrenNameDidntExist.Where(x => Ext.FileOrDirectoryExists(Path.Combine(FullLocalPath, Path.GetFileName(x)))).Select(x => new IELocalFSI(this, Path.GetFileName(x), false, !_optOutOfHashTable));

			fsisInCollection.AddRange(newFSIs);
			// Nodes whose paths are no longer on disk are left out, so they drop from the list.
			return fsisInCollection;
		}

		#endregion

		#region UI Visuals

		public override string FullPath => FullLocalPath;
		public override string LocalPath => FullLocalPath;

		public override DateTime? DateModified
		{
			get
			{
				// A failed read is stored as null as well, so it is not retried until a refresh
				// removes the key.
				var cacheKey = "iExplorer.IELocalFSI.DateModified";
				if (Cache.Contains(cacheKey))
				{
					return Cache.Retrieve<DateTime?>(cacheKey);
				}

				DateTime? result;
				try
				{
					var fileInfo = new FileInfo(FullPath);
					result = fileInfo?.LastWriteTime;
				}
				catch
				{
					result = null;
				}

				Cache.Store(cacheKey, result);

				return result;
			}
		}

		#endregion

		#region File Read/Write

		/// <summary>
		/// A folder has no content stream, so writing it does nothing.
		/// </summary>
		public override void WriteStream(Stream stream)
		{
			if (!IsDirectory) base.WriteStream(stream);
		}

		public override ReadableIStream OpenIStreamForRead()
		{
			return IsDirectory ? null : new LocalPathIStream(this);
		}

		public override ulong? FileLength
		{
			get
			{
				// Folders store null. A file stores its byte count as ulong. The value stays until
				// the parent's next refresh clears the key.
				var cacheKey = "iExplorer.IELocalFSI.FileLength";
				if (Cache.Contains(cacheKey))
				{
					return Cache.Retrieve<ulong?>(cacheKey);
				}

				ulong? result;
				if (!IsDirectory)
				{
					var r = new FileInfo(FullPath)?.Length;
					if (!r.HasValue)
					{
						result = null;
						Cache.Store(cacheKey, result);
						return result;
					}

					result = (ulong)r;
					Cache.Store(cacheKey, result);
					return result;
				}

				result = null;
				Cache.Store(cacheKey, result);
				return result;
			}
		}

		/// <summary>
		/// FileAttributes flags are returned as their raw bit values.
		/// </summary>
		public override uint WinStyleFileAttributes => (uint)new FileInfo(FullPath).Attributes;

		#endregion

		#region Drag and Drop

		public override bool AcceptsDrop => IsDirectory;

		/// <summary>
		/// A plain drop accepts only copyable local items, which are moved or aliased depending on
		/// ShouldMove. A copy drop accepts any source that can be copied.
		/// </summary>
		public override IETransferActionType GetTransferActionTypeWithFSI(FileSystemItem fsi, bool wantsCopy)
		{
			if (wantsCopy == false)
			{
				if (fsi.FSIType != FSItemType.LocalPath || !fsi.CanCopy) return IETransferActionType.Nothing;
				return !fsi.ShouldMove ? IETransferActionType.MakeAlias : IETransferActionType.Move;
			}

			if (!fsi.CanCopy) return IETransferActionType.Nothing;

			return IETransferActionType.Copy;
		}

		#endregion

		public override bool ShouldDelete => true;

		/// <summary>
		/// Photo assets set both creation and write times, and other sources set only the write
		/// time. Any failure is swallowed, so a copy never fails because of timestamps.
		/// </summary>
		private void ApplyDeviceTimestamp(FileSystemItem sourceFSI, string targetPath)
		{
			try
			{
				if (sourceFSI.FSIType == FSItemType.Photo)
				{
					var photoFsi = sourceFSI as AssetFSI;
					if (photoFsi?.DateAdded != null)
					{
						File.SetCreationTimeUtc(targetPath, photoFsi.DateAdded.Value);
					}

					if (photoFsi?.DateModified != null)
					{
						File.SetLastWriteTimeUtc(targetPath, photoFsi.DateModified.Value);
					}
				}
				else if (sourceFSI.DateModified != null)
				{
					File.SetLastWriteTimeUtc(targetPath, sourceFSI.DateModified.Value);
				}
			}
			catch {/* no-op */}
		}

		public override FileSystemItem CopyFileNodeIntoChildren(FileSystemItem sourceFSI, IETransferActionType transferActionType, CancellationToken cancelToken, FileExistsBehavior fileExistsBehavior = FileExistsBehavior.replace, string targetFilename = null)
		{
			cancelToken.ThrowIfCancellationRequested();

			// The passed name (the one picked in the Save As dialog) wins; without it the source's
			// own drag name is used.
			targetFilename = targetFilename ?? sourceFSI.FileNameForDragging;
			targetFilename = MPUtilities.RemoveInvalidFilenameChars(targetFilename);
			// The name is cleaned of invalid characters and limited in length before it is joined
			// to this folder's path.
			var destFile = Path.Combine(FullPath, MPUtilities.restrictFileNameTo150Chars(targetFilename));

			if (File.Exists(destFile))
			{
				switch (fileExistsBehavior)
				{
					// Replace deletes the old file and rebuilds Children without the node for that
					// path, compared case-insensitively, so the new node does not sit beside a
					// stale one.
					case FileExistsBehavior.replace:
						File.Delete(destFile);
						Children = new System.Collections.Concurrent.ConcurrentBag<FileSystemItem>(Children.Where(x => !string.Equals(x.FullPath, destFile, StringComparison.OrdinalIgnoreCase)));
						break;
					// Skip copies nothing and returns the node already listed for that path.
					case FileExistsBehavior.skip:
						return ChildWithPath(destFile);
					default:
						// Any other behaviour keeps both files by picking another destination
						// path.
						destFile = destFile.IncrementFilePathIfNeeded();
						break;
				}
			}

			// The cancel token goes to the source's copy, so a cancel can stop the transfer part
			// way.
			sourceFSI.CopyFileToPath(destFile, cancelToken);

			// ds-2750: apply timestamp to new file
			ApplyDeviceTimestamp(sourceFSI, destFile);

			var newlyCopiedChild = new IELocalFSI(this, Path.GetFileName(destFile), false);

			Children.Add(newlyCopiedChild);
			// The bag is rebuilt from its own contents after the Add and assigned back to
			// Children.
			Children = new System.Collections.Concurrent.ConcurrentBag<FileSystemItem>(Children);

			return newlyCopiedChild;
		}

		/// <summary>
		/// Returns the node at the new path, or null if the move or the lookup that follows it
		/// throws. The exception is only written to the console.
		/// </summary>
		public override FileSystemItem MoveWithNewFullPath(string newFullPath)
		{
			FileSystemItem parentFSI = ParentNode;
			newFullPath = newFullPath.Replace("/", @"\");

			FileSystemItem movedNode = null;

			try
			{
				if (IsDirectory) //use Directory to move a directory (w/ children)
				{
					Directory.Move(FullPath, newFullPath);
				}
				else
				{
					File.Move(FullPath, newFullPath);
				}

				//post move
				FileSystemItem destParentFSI = DefaultTopMostNode.ChildWithPath(Path.GetDirectoryName(newFullPath)); //can't refresh a child, must be top
				destParentFSI.RefreshChildren();

				//refresh self
				parentFSI.RefreshChildren();
				parentFSI.ActivateDirectory(false); //forces old childrens to release file locks

				movedNode = destParentFSI.ChildWithPath(Path.GetFileName(newFullPath));
			}
			catch (Exception exc)
			{
				Console.WriteLine(exc.ToString());
			}

			return movedNode;
		}

		public override FileSystemItem AddNewFolderChild(string folderName, bool focusAndRenameAfterCreation)
		{
			folderName = folderName.SanitizeFilename();
			Directory.CreateDirectory(Path.Combine(FullPath, folderName));

			var newChild = new IELocalFSI(this, folderName, false);

			// Listed at once, as a copied file is (the next New Folder then picks another name).
			Children.Add(newChild);
			Children = new System.Collections.Concurrent.ConcurrentBag<FileSystemItem>(Children);

			return newChild;
		}

		public override bool IsReadOnly => false;
		/// <summary>
		/// The refresh runs even when the delete fails, so the listing matches whatever is left on
		/// disk. A permission failure is always shown; other failures are shown only outside silent
		/// mode.
		/// </summary>
		public override void RemoveChildNode(FileSystemItem fsiChild)
		{
			try
			{
				if (fsiChild.IsDirectory)
				{
					Directory.Delete(fsiChild.FullPath, true);
				}
				else
				{
					File.Delete(fsiChild.FullPath);
				}
			}
			catch (UnauthorizedAccessException)
			{
				System.Windows.MessageBox.Show($"Unable to delete '{fsiChild.DisplayName}' due to permissions.", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
			}
			catch
			{
				if (!App.IsSilentMode)
				{
					System.Windows.MessageBox.Show($"Unable to delete '{fsiChild.DisplayName}.'", "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
				}
			}

			RefreshChildren();
		}

		public override bool CanBeRenamed => true;

		public override bool HandlesContextMenu_Open => true;
		public override bool HandlesContextMenu_OpenWith => !IsDirectory;
		public override bool HandlesContextMenu_ToggleBookmark => IsDirectory;
		public override bool HandlesContextMenu_Copy => true;
		public override bool HandlesContextMenu_Paste => true; // just means Paste+Duplicate
		public override bool HandlesContextMenu_Duplicate => true;
		public override bool HandlesContextMenu_Delete => true;
		public override bool HandlesContextMenu_NewFolder => IsDirectory;
		public override bool HandlesContextMenu_AddFiles => IsDirectory;
		public override bool HandlesContextMenu_ExportToDestination => true;
		public override bool HandlesContextMenu_ViewInExplorer => true;

		/// <summary>
		/// Reads up to length bytes starting at offset. Near the end of the file BinaryReader
		/// returns a shorter array. Folders return null.
		/// </summary>
		public override byte[] ReadBytes(long offset, int length, bool autoclose = true)
		{
			if (IsDirectory) { return null; }

			var fs = new FileStream(FullPath, FileMode.Open, FileAccess.Read);
			var br = new BinaryReader(fs);
			br.BaseStream.Seek(offset, SeekOrigin.Begin);
			var rtn = br.ReadBytes(length);
			br.Close();
			fs.Close();

			return rtn;
		}

		/// <summary>
		/// Local nodes write nothing here and always report 0 bytes written.
		/// </summary>
		public override int WriteBytes(long dataOffset, byte[] buffer, bool autoclose = true)
		{
			return 0;
		}
	}
}
