/*
 * Wraps a single MPMediaTrack from the media library database as a read-only file-system node, and
 * formats its metadata for display columns and the preview pane. File access is delegated. FSIRef
 * lazily resolves the track's fileSource path against the device root's FSIMedia node and caches
 * the result. ReadBytes, WriteBytes, CachedFilePath and OpenIStreamForRead forward to that node,
 * or fall back to null, 0 or false when it can't be found. Names for mounting and dragging combine
 * artist, title and album with the source file's extension. IEFSIMediaRoot creates these nodes,
 * and its playlists share them.
 */
#region usingStatements
using System;
using System.Data.SQLite;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.IO;
using System.ComponentModel;
using System.Collections.Generic;
using BriviTor_WPF;
using TorriVo;
using CBFSNet;
using IDeviceLibrary;
using iExplorer.Utilities;
using iExplorer.Utilities.Win32;
using iExplorer.Database_Parsing.General;
using iExplorer.Database_Parsing.Media;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Controls.SyncOptionControls;
using iExplorer.Controls.SyncOptionControls.BackupControls;
using iExplorer.Menu_Controls;
#endregion

namespace iExplorer
{
    internal class IEFSIMediaTrack : IEFileSystemItem
    {
        /// <summary>
        /// The wrapped database record that backs every metadata property below.
        /// IEFSIMediaRoot.FSIMediaTrackWithMPMediaTrack matches nodes by comparing this field.
        /// </summary>
        public readonly MPMediaTrack Track;

        //representing the iphone fs item
        private IEFileSystemItem _FSIRef;

        #region constructors
        
        /// <summary>
        /// The parent is typed as IEFSIMediaRoot, which ParentMediaRoot and ParentDeviceRootFSI
        /// later cast back to.
        /// </summary>
        public IEFSIMediaTrack(IEFSIMediaRoot parentFSI, MPMediaTrack t)
            : base(parentFSI, FSItemType.MediaTrack, true)
        {
            this.Track = t;
        }

        #endregion
        

        public override string DisplayName
        {
            get 
            {
                string retVal = null;
                // Picks the best available name: "Artist - Title" when both are set, otherwise
                // whichever one exists, otherwise a placeholder. For example, artist "A" with an
                // empty title gives "A".
                if (this.Artist != null && this.Artist.Length > 0 && this.Title != null && this.Title.Length > 0)
                {
                    retVal = this.Artist + " - " + this.Title;
                }
                else if (this.Title != null && this.Title.Length > 0)
                {
                    retVal = this.Title;
                }
                else if (this.Artist != null && this.Artist.Length > 0)
                {
                    retVal = this.Artist;
                }
                else
                {
                    retVal = "(untitled track)";
                }

                // Every branch, including the placeholder, goes through
                // RemoveInvalidFileSystemCharactersFromPath before it is returned.
                retVal = MPUtilities.RemoveInvalidFileSystemCharactersFromPath(retVal);

                return retVal;
            }
        }

        //Returns the desktop file name to be used for exporting to the destination (for DG)
        //We use the file name to put the track name (artist, title, album), not the file path (track id)
        public override string FileNameForDragging
        {
            get
            {
                // Combines ArtistTitleAlbum with the extension taken from the device path in
                // fileSource, then passes the result through the 150-character limit in
                // MPUtilities.
                return MPUtilities.restrictFileNameTo150Chars(this.Track.ArtistTitleAlbum + IDPathInfo.UnixGetPathExtension(this.Track.fileSource));
            }
        }

        public override string MountedRelativePath
        {
            // Builds the same string as FileNameForDragging, so a mounted file and a dragged copy
            // share one name.
            get
            {
                //return Track.ArtistTitleAlbum so we can write exact file name during mount
                return MPUtilities.restrictFileNameTo150Chars(this.Track.ArtistTitleAlbum + IDPathInfo.UnixGetPathExtension(this.Track.fileSource));
            }
        }

        /// <summary>
        /// The file on the device that we use to interact with.
        /// </summary>
        public IEFileSystemItem FSIRef
        {
            get
            {
                // Resolved once and then cached. A failed lookup leaves the field null, so the
                // search and its error log repeat on every later access until one succeeds.
                if (_FSIRef == null)
                {
                    try
                    {
                        // Looks up fileSource below the device root's FSIMedia node. Any exception
                        // is logged and treated as not found instead of being passed on.
                        _FSIRef = this.ParentDeviceRootFSI.FSIMedia.GetChildWithPath(this.Track.fileSource);
                    }
                    catch(Exception e) 
                    {
                        TorriVo.LogViewer.LogEvent("Error: " + e.ToString());
                    }

                    if (_FSIRef == null) { TorriVo.LogViewer.LogEvent("Error!  Couldn't find track at path: " + this.Track.fileSource); }
                }
                return this._FSIRef;
            }
        }

        public override byte[] ReadBytes(long dataOffset, int dataLength)
        {
            // Returns null instead of throwing when the device file can't be located, so callers
            // must check the result.
            if (this.FSIRef != null)
            {
                return this.FSIRef.ReadBytes(dataOffset, dataLength);
            }
            else
            {
                return null;
            }
        }

        public override int WriteBytes(long dataOffset, byte[] buffer)
        {
            // Forwards to the device node, and reports 0 bytes written when the track's file can't
            // be located.
            if (this.FSIRef != null)
            {
                return this.FSIRef.WriteBytes(dataOffset, buffer);
            }
            else
            {
                return 0;
            }
        }

        public IEDeviceRootFSI ParentDeviceRootFSI
        {
            // Goes up two levels: to the parent media root, then to its parent. The as-cast gives
            // null instead of throwing if that node isn't an IEDeviceRootFSI; FSIRef's lookup then
            // fails inside its try block.
            get { return this.ParentMediaRoot.ParentNode as IEDeviceRootFSI; }
        }

        internal IEFSIMediaRoot ParentMediaRoot //convenience
        {
            get { return (IEFSIMediaRoot)this.ParentNode; }
        }

        #region iTunesMetadata

        /// <summary>
        /// Maps null to empty, so display and preview code can test Length without a null check.
        /// Title, Album and Genre follow the same pattern.
        /// </summary>
        public string Artist
        {
            get 
            {
                if (this.Track.artist != null)
                {
                    return this.Track.artist;
                }
                else
                {
                    return "";
                }
            }
        }

        public string Title
        {
            get 
            {
                if (this.Track.name != null)
                {
                    return this.Track.name;
                }
                else
                {
                    return "";
                }
            }
        }

        public string Album
        {
            get 
            {
                if (this.Track.album != null)
                {
                    return this.Track.album;
                }
                else
                {
                    return "";
                }
            }
        }

        public string Genre
        {
            get
            {
                if (this.Track.genre != null)
                {
                    return this.Track.genre;
                }
                else
                {
                    return "";
                }
            }
        }
        public uint Rating
        {
            get 
            {
                return this.Track.rating;
            }
        }

        public string RatingStars
        {
            get
            {
                // A rating of 0 shows nothing; otherwise there is one star per rating unit, so a
                // rating of 3 gives three stars. On Windows XP an asterisk replaces the star
                // character.
                if (this.Rating == 0)
                {
                    return "";
                }
                else
                {
                    char c = '★';
                    string retVal = "";
                    if (MPUtilities.IsWindowsXP()) {
                        c = '*';
                    }
                    for (int i = 0; i < this.Rating; i++)
                    {
                        retVal += c.ToString();
                    }
                    return retVal;
                }
            }
        }
        
        public string PlayCount
        {
            get
            {
                // Zero plays shows a blank instead of "0".
                if (this.Track.playCount == 0)
                {
                    return "";
                }
                else
                {
                    return this.Track.playCount.ToString();
                }
            }
        }

        public override string FileType
        {
            get
            {
                return this.Track.fileType;
            }
        }

        public override DateTime? DateModified
        {
            get
            {
                return this.Track.dateLastModified;
            }
        }

        public DateTime? DateAdded
        {
            get
            {
                return this.Track.dateAdded;
            }
        }

        public string AudioBitRate
        {
            get
            {
                if (this.Track.bitRate > 0)
                {
                    // For example, a bitRate of 256 gives "256 kbps"; a value that is not positive
                    // shows blank.
                    return this.Track.bitRate.ToString() + " kbps";
                }
                else
                {
                    return "";
                }
            }
        }

        public override ulong? FileLength
        {
            get 
            {
                // Exposes the database byte size, not a size read from the device file; the
                // preview pane uses the device node's own FileLength instead.
                return this.Track.byteSize;
            }
        }
        public string DurationInSeconds
        {
            get
            {
                // Prefers duration and falls back to timeInMillis, dividing either by 1000 to get
                // seconds; for example, a duration of 215000 gives "215". Blank when neither is
                // positive.
                if (this.Track.duration > 0)
                {
                    return (this.Track.duration / 1000).ToString();
                }
                else if (this.Track.timeInMillis > 0)
                {
                    return (this.Track.timeInMillis / 1000).ToString();
                }
                else
                {
                    return "";
                }
            }
        }

        public string FormattedDuration
        {
            get
            {
                // Passes the seconds string to ConvertSecondsToString, so that helper receives ""
                // when no duration is known.
                return MPUtilities.ConvertSecondsToString(this.DurationInSeconds);
            }
        }

        public string FormattedFileSize
        {
            get
            {
                // Returns null, not an empty string, for a zero size.
                if (this.Track.byteSize == 0)
                {
                    return null;
                }
                else
                {
                    return MPUtilities.getFileLengthString(this.Track.byteSize);
                }
            }
        }

        public string iTunesStatus
        {
            get
            {
                // Shows a single letter, Y or N, taken from existsIniTunes.
                if (this.Track.existsIniTunes)
                {
                    return "Y";
                }
                else
                {
                    return "N";
                }
            }
        }

        public ImageSource iTunesIcon
        {
            get
            {
                // Until the match check has run, every track shows the unknown icon. After it, the
                // status picks the icon: both failure states share the red X, and any status not
                // listed falls through to the unknown icon. A new BitmapImage is built on each
                // read.
                if (this.Track.hasCheckedForiTunesMatch)
                {
                    switch (this.Track.status)
                    {
                        case MPMediaTrackStatus.OnDeviceOnly:
                            return new BitmapImage(new Uri("pack://application:,,,/Images/Media/icon_newTrack.png"));
                        case MPMediaTrackStatus.OnDeviceAndPC:
                            return new BitmapImage(new Uri("pack://application:,,,/Images/Media/icon_copiedTrack.png"));
                        case MPMediaTrackStatus.FailedTransfer:
                        case MPMediaTrackStatus.FailediTunesImport:
                            return new BitmapImage(new Uri("pack://application:,,,/Images/Media/icon_redX.png"));
                        case MPMediaTrackStatus.CopyingFile:
                            return new BitmapImage(new Uri("pack://application:,,,/Images/Media/icon_copyingTrack.png"));
                        case MPMediaTrackStatus.ImportingToiTunes:
                            return new BitmapImage(new Uri("pack://application:,,,/Images/Media/icon_importingTrack.png"));
                        case MPMediaTrackStatus.QueuedForiTunesImport:
                            return new BitmapImage(new Uri("pack://application:,,,/Images/Media/icon_queuedTrack.png"));
                    }
                }
                return new BitmapImage(new Uri("pack://application:,,,/Images/Media/icon_unknownTrack.png"));
            }
        }

        public string Year
        {
            get 
            {
                if (this.Track.year > 0)
                {
                    return this.Track.year.ToString();
                }
                else
                {
                    return "";
                }
            }
        }
        public string TrackNumberOnly
        {
            get 
            {
                // Track numbers that are not positive show blank.
                if (this.Track.trackNumberInAlbum > 0)
                {
                    return this.Track.trackNumberInAlbum.ToString();
                }
                else
                {
                    return "";
                }
            }
        }

        public string TrackNumberWithTrackCount
        {
            get
            {
                // Track number 0 gives a blank, and a total of 0 gives the number alone;
                // otherwise, for example, 3 and 12 give "3 of 12".
                if (this.Track.trackNumberInAlbum == 0)
                {
                    return "";
                }
                else
                {
                    if (this.Track.totalTracksInAlbum == 0)
                    {
                        return this.TrackNumberOnly;
                    }
                    else
                    {
                        return this.Track.trackNumberInAlbum.ToString() + " of " + this.Track.totalTracksInAlbum.ToString();
                    }
                }
            }
        }

        public ImageSource MediaArtwork
        {
            get
            {
                // Artwork is fetched once and cached on the MPMediaTrack record, not on this node.
                if (this.Track.ArtworkImage == null)
                {
                    this.Track.ArtworkImage = MPMediaArtworkManager.GetArtworkImageForTrack(this);
                }
                return this.Track.ArtworkImage;
            }
        }
        #endregion

        public override IECenterAreaViewMode CenterAreaViewMode
        {
            get { return IECenterAreaViewMode.MediaLibrary; }
        }

        public override string CachedFilePath
        {
            get
            {
                // Delegates to the resolved device node, and returns null when the file can't be
                // located.
                if (this.FSIRef != null)
                {
                    return FSIRef.CachedFilePath;
                }
                else
                {
                    return null;
                }
            }
        }

        public override bool CachedFilePathIsLoaded
        {
            get
            {
                // False when unresolved, so a missing file never reports a loaded cache.
                if (this.FSIRef != null)
                {
                    return this.FSIRef.CachedFilePathIsLoaded;
                }
                else
                {
                    return false;
                }
            }
        }

        public override bool IsReadOnly()
        {
            return true; //List is at the iExplorer level.  Items can't be dragged into current tracks
        }
        
        #region DragDrop and FSI drags
        /// <summary>
        /// Left empty, so nothing is written to a stream passed in.
        /// </summary>
        public override void WriteStream(Stream stream)
        {
        }

        /// <summary>
        /// This allows us to open non local media library tracks and read them.
        /// </summary>
        /// <returns></returns>
        public override ReadableIStream OpenIStreamForRead()
        {
            //Use existing file system level file paths instead for all that works here!
            if (this.FSIRef == null)
            {
                return null;
            }
            // Chooses the stream by the resolved node's type, device path or local path. Any other
            // node type gives null, as does an unresolved track.
            if (this.FSIRef.FSIType == FSItemType.DevicePath)
            {
                return new DevicePathIStream(this.FSIRef as IEDevicePathFSI);
            }
            else if (this.FSIRef.FSIType == FSItemType.LocalPath)
            {
                return new LocalPathIStream(this.FSIRef as IELocalFSI);
            }
            return null;
        }
        
        public override bool HandlesContextMenu_Copy
        {
            // Both handler flags return true, marking copy and export-to-destination as handled by
            // this node type.
            get {
                return true;
            }
        }

        public override bool HandlesContextMenu_ExportToDestination
        { 
            get {
                return true;
            }
        }

        #endregion

        private void AddValueToPreviewDetailsList(List<IEPreviewDetailsBindingItem> l, string name, string value)
        {
            if (String.IsNullOrEmpty(value))
            {
                return;
            }
            l.Add(new IEPreviewDetailsBindingItem(name, value));
        }

        public override List<IEPreviewDetailsBindingItem> GetPreviewDetailsBindingItems()
        {
            List < IEPreviewDetailsBindingItem > items = new List<IEPreviewDetailsBindingItem>();
            // If the track file can't be resolved, the pane shows a single error row and none of
            // the metadata.
            if (this.FSIRef == null)
            {
                AddValueToPreviewDetailsList(items, "Error:", "Unable to locate track.");
                return items;
            }

            AddValueToPreviewDetailsList(items, "Artist:", this.Artist);
            AddValueToPreviewDetailsList(items, "Title:", this.Title);
            AddValueToPreviewDetailsList(items, "Album:", this.Album);
            AddValueToPreviewDetailsList(items, "Duration:", this.FormattedDuration);

            // Size comes from the device node, not Track.byteSize, and is shown only when it is
            // known and positive. _FSIRef is read directly because the FSIRef check above has
            // already filled it.
            if (this._FSIRef.FileLength != null && this._FSIRef.FileLength > 0)
            {
                string s = MPUtilities.getFileLengthString(this._FSIRef.FileLength.Value);
                AddValueToPreviewDetailsList(items, "Size:", s);
            }
            AddValueToPreviewDetailsList(items, "Genre:", this.Genre);
            AddValueToPreviewDetailsList(items, "Bit Rate:", this.AudioBitRate);
            AddValueToPreviewDetailsList(items, "Play Count:", this.PlayCount);
            AddValueToPreviewDetailsList(items, "Comments:", this.Track.comment);
            AddValueToPreviewDetailsList(items, "Rating:", this.RatingStars);
            AddValueToPreviewDetailsList(items, "Year:", this.Year);

            // The type text comes from the resolved device node, not from the track's fileType.
            AddValueToPreviewDetailsList(items, "Type:", this.FSIRef.TypeString);

            return items;
        }

        public override ImageSource DisplayImage
        {
            get
            {
                // Uses the same artwork lookup as MediaArtwork but caches the image in
                // SpecialImage on this node; the setter ignores assigned values.
                if (this.SpecialImage == null)
                {
                    this.SpecialImage = MPMediaArtworkManager.GetArtworkImageForTrack(this);
                }

                return this.SpecialImage;
            }
            set
            {
            }
        }
    }
}
