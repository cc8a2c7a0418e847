/*
 * Presents one voice memo record from a parsed backup as a read-only file item. The audio lives in
 * another backup item, found in the backup's MediaDomain by the memo's path. FSIRef looks that
 * item up once through Cache, and reading, writing, caching, copying, length and preview type all
 * forward to it. The title, dates and duration come from the VoiceMemo record. Opening a stream
 * requires registration and a cached local copy.
 */
using iExplorer.Database_Parsing.Backups.Voice_Memos;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Utilities;
using System;
using System.IO;
using System.Threading;
using iExplorer.Tasks;

namespace iExplorer.File_System_Item.Backups.Voice_Memos
{
    public class IEFSIVoiceMemoItem : FileSystemItem
    {
        #region Properties

        IEBackupFSI BackupFSI { get; }
        VoiceMemo Memo { get; }
        string _filePathWithExtension;

        #endregion

        public IEFSIVoiceMemoItem(IEBackupFSI backupRootFSI, VoiceMemo memo) : base(backupRootFSI.fsi_Voicemail, FSItemType.VoiceMemoItem, true)
        {
            BackupFSI = backupRootFSI;
            Memo = memo;
        }

        public override bool IsReadOnly
        {
            get
            {
                return true;
            }
        }

        public override string DisplayName
        {
            get
            {
                return Memo.Title;
            }
        }

        public override System.Windows.Media.ImageSource DisplayImage
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Returns null when no referenced file was found, rather than throwing.
        /// </summary>
        public override byte[] ReadBytes(long dataOffset, int dataLength, bool autoclose = true)
        {
            if (FSIRef != null)
                return FSIRef.ReadBytes(dataOffset, dataLength, autoclose);
            return null;
        }

        public override int WriteBytes(long dataOffset, byte[] buffer, bool autoclose = true)
        {
            if (FSIRef != null)
                return FSIRef.WriteBytes(dataOffset, buffer, autoclose);
            // -1 signals that there is no referenced file to write to.
            return -1;
        }

        /// <summary>
        /// This forwards without a null check, so FSIRef must resolve to a non-null item before
        /// this member or the copy members below are used.
        /// </summary>
        public override string _CacheFile()
        {
            return FSIRef._CacheFile();
        }

        public override string CachedFilePath
        {
            get
            {
                return FSIRef.CachedFilePath;
            }
        }
        public override FileSystemItem CopyFileNodeIntoChildren(FileSystemItem sourceFSI, IETransferActionType transferActionType, CancellationToken cancelToken, FileExistsBehavior fileExistsBehavior = FileExistsBehavior.replace, string targetFilename = null)
        {
            return FSIRef.CopyFileNodeIntoChildren(sourceFSI, transferActionType, cancelToken, fileExistsBehavior, targetFilename);
        }
        public override void CopyFileToPath(string path, CancellationToken cancelToken)
        {
            FSIRef.CopyFileToPath(path, cancelToken);
        }
        public override bool CachedFilePathIsLoaded
        {
            get
            {
                return FSIRef?.CachedFilePathIsLoaded ?? false;
            }
        }

        public override ulong? FileLength
        {
            get { return FSIRef?.FileLength; }
        }

        public override void WriteStream(Stream stream)
        {

        }

        public override ReadableIStream OpenIStreamForRead()
        {
            // When the app is not registered, the registration dialog is shown and null is
            // returned, so no data is transferred.
            if (RegistrationManager.AppIsNotRegistered)
            {
                IERegisterWindowDialog.Show(false, "Voice Memo Transfer");
                return null;
            }
            // Nothing is cached here. The result stays null until FSIRef's file has a cached local
            // path.
            if (FSIRef?.CachedFilePath == null)
                return null;
            return new LocalPathIStream(FSIRef.CachedFilePath);
        }

        public override string FileNameForDragging
        {
            // Colons become dots and slashes become dashes, and the extension comes from the memo
            // path. For example, ExportTitle "Memo 10:30 1/2" with a path ending in ".m4a" gives
            // "Memo 10.30 1-2.m4a" before invalid characters are stripped.
            get { return MPUtilities.RemoveInvalidFilenameChars(ExportTitle.Replace(":", ".").Replace("/", "-") + Path.GetExtension(Memo.Path)); }
        }

        #region Memo

        public string Title
        {
            get
            {
                return Memo.Title;
            }
        }
        public DateTime? DateCreated
        {
            get
            {
                return Memo.DateCreated;
            }
        }
        public TimeSpan? Duration
        {
            get
            {
                // The memo's duration is stored as seconds, so 75 becomes a TimeSpan of 1 minute
                // 15 seconds.
                if (!Memo.Duration.HasValue)
                    return null;
                return TimeSpan.FromSeconds(Memo.Duration.Value);
            }
        }
        public string FormattedDuration
        {
            get
            {
                // Null when the memo has no duration.
                return Duration?.Prettify();
            }
        }
        public string ExportTitle
        {
            get
            {
                return Memo.ExportTitle;
            }
        }
        public string MemoPath
        {
            get
            {
                return Memo.Path;
            }
        }

        #endregion

        #region Preview Pane

        public override string PreviewDetail_Location
        {
            get
            {
                return Memo.Path;
            }
        }

        public override IEPreviewType PreviewType
        {
            get
            {
                return FSIRef?.PreviewType ?? IEPreviewType.Unknown;
            }
        }

        public override object PreviewIconKind
        {
            get { return MahApps.Metro.IconPacks.PackIconMaterialKind.Microphone; }
        }

        #endregion




        /// <summary>
        /// The voice memo itself cross-references another actual backup FSI. This property
        /// looks up and wraps that ref.
        /// </summary>
        public FileSystemItem FSIRef
        {
            get
            {
                // The database lookup runs only while Cache lacks this key. After that, the stored
                // item is returned without another lookup.
                const string cacheKey = "iExplorer.File_System_Item.Backups.Voice_Memos.IEFSIVoiceMemoItem.FSIRef";
                FileSystemItem cacheValue;
                if (Cache.Contains(cacheKey))
                    cacheValue = Cache.Retrieve<FileSystemItem>(cacheKey);
                else
                {
                    cacheValue = BackupFSI.fsi_BackupExplorer.GetBackupPathFSI("MediaDomain", Memo.Path);
                    Cache.Store(cacheKey, cacheValue);
                }

                return cacheValue;
            }
        }
        /// <summary>
        /// Locates the memo's file in the backup's MediaDomain by its Memo.Path.
        /// </summary>
        public FSILocator Locator
        {
            get { return new FSILocator("MediaDomain", Memo.Path); }
        }

        public override bool MatchesFilterText(string filterText)
        {
            if (string.IsNullOrWhiteSpace(filterText))
                return true;
            // The match is a case-sensitive substring test on the title. A blank filter matches
            // everything, and a null title never matches.
            return Memo.Title?.Contains(filterText) ?? false;
        }
    }
}
