/*
 * Builds the list of purchased tracks from the plist files in the device's Media/Purchases folder.
 * GetPurchases first checks that the folder exists, then lists Purchases through the com.apple.afc
 * service. It keeps the .plist files other than StorePurchasesInfo and, for each one, reads its
 * bytes, converts the binary plist to XML and parses it into a dictionary. Values from the
 * download-info dictionary are then copied onto a new MPMediaTrack. A progress status item is
 * updated per file, a file that fails is logged and skipped, and the list is returned empty when
 * the folder is missing.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using IDeviceLibrary;
using iExplorer.Utilities;
using TorriVo;
using Selmelin;

namespace iExplorer
{    
    /// <summary>
    /// Holds only the parent database manager; all the work happens in GetPurchases.
    /// </summary>
    internal sealed class MPPurchasesParser
    {
        // Plist Keys
        private const string KEY__BIT_RATE = "bitRate";
        private const string KEY__DISC_COUNT = "discCount";
        private const string KEY__TRACK_COUNT = "trackCount";
        private const string KEY__TRACK_NUMBER = "trackNumber";
        private const string KEY__DISC_NUMBER = "discNumber";
        private const string KEY__YEAR = "year";
        private const string KEY__ITEM_NAME = "itemName";
        private const string KEY__GENRE = "genre";
        private const string KEY__ARTIST_NAME = "artistName";
        private const string KEY__PLAYLIST_NAME = "playlistName";
        private const string KEY__DURATION = "duration";
        private const string KEY__SAMPLE_RATE = "sampleRate";
        /// <summary>
        /// "asset-info" is a top-level plist key whose dictionary holds "file-size". The other keys
        /// above are read from the download-info dictionary.
        /// </summary>
        private const string KEY__ASSET_INFO = "asset-info";
        private const string KEY__FILE_SIZE = "file-size";
        /// <summary>
        /// Top-level key of each purchase plist under which the track metadata lives. A plist
        /// without it makes the indexer throw, and that file is skipped.
        /// </summary>
        private const string KEY__DOWNLOAD_INFO = "com.apple.iTunesStore.downloadInfo";
        private const string KEY__ARTWORK_ASSET_FILENAME = "artworkAssetFilename";
        private const string KEY__MEDIA_ASSET_FILENAME = "mediaAssetFilename";
        private const string KEY__TRACK_PERSISTENT_ID = "trackPersistentID";
        private const string KEY__KIND = "kind";
        private const string KEY__PURCHASE_DATE = "purchaseDate";
        
        // Media Types
        private const string PURCHASES_MEDIA_TYPE__SONG = "song";
        /// <summary>
        /// These, with "song", are the kind values the switch maps to track types. Any other kind
        /// leaves TrackType as MPMediaTrack set it.
        /// </summary>
        private const string PURCHASES_MEDIA_TYPE__AUDIO_BOOK = "book";
        private const string PURCHASES_MEDIA_TYPE__MUSIC_VIDEO = "music-video";
        
        private IEDeviceDatabaseManager _parentDDM;

        /// <summary>
        /// The parent supplies the device root path and the device used to list files.
        /// </summary>
        internal MPPurchasesParser(IEDeviceDatabaseManager parent)
        {
            _parentDDM = parent;
        }

        /// <summary>
        /// Collects tracks inside a status block and returns the list after the block ends.
        /// </summary>
        internal List<MPMediaTrack> GetPurchases()
        {
            List<MPMediaTrack> purchasesPlistList = new List<MPMediaTrack>();

            string purchasesPlistPath = MPUtilities.CombineDevicePath(_parentDDM.DeviceRootFSI.DisplayPath, @"Media/Purchases");
            MPStatusManager.SimpleStatusBlock("Loading purchases...", delegate()
            {
                // When the folder cannot be resolved, the block does nothing and an empty list is
                // returned.
                IEFileSystemItem purchasesFolder = IEFileSystemItem.GetFileSystemItemWithDisplayPath(purchasesPlistPath);
                if (purchasesFolder != null)
                {
                    // Enumerate contents of Purchases folder
                    string[] unloadedItems = this._parentDDM.DeviceRootFSI.Device.GetContents("Purchases", "com.apple.afc", true);
                    // Keeps entries whose extension equals ".plist" and whose path without
                    // extension is not "StorePurchasesInfo". String == is a case-sensitive ordinal
                    // comparison, so ".PLIST" is not kept. The query is deferred, so Count() and
                    // the foreach each run it.
                    IEnumerable<string> plistsEnum = from x in unloadedItems where IDPathInfo.UnixGetPathExtension(x) == ".plist" && IDPathInfo.UnixGetPathWithoutExtension(x) != "StorePurchasesInfo" select x;
                    int totalCount = plistsEnum.Count();
                    // A double, so the division below is floating-point. With two ints, 3 / 4
                    // would give 0 instead of 0.75.
                    double plistCounter = 1;
                    MPStatusManager.MPStatusItem statusItem = MPStatusManager.CreateProgressItem(String.Format("Loading purchase {0} of {1}...", plistCounter.ToString(), totalCount.ToString()));

                    // Parse each .plist	
                    foreach (string plistToOpen in plistsEnum)
                    {
                        statusItem.Text = String.Format("Loading purchase {0} of {1}...", plistCounter.ToString(), totalCount.ToString());
                        // Set before the counter is incremented, so the first file shows 1/N and
                        // the last shows N/N = 1.0. With no plists the loop never runs and nothing
                        // is divided by zero.
                        statusItem.Progress = plistCounter / totalCount;
                        plistCounter++;

                        try
                        {
                            // Only the file name is kept from the listed entry and joined again
                            // under the Purchases display path.
                            string plistPath = MPUtilities.CombineDevicePath(purchasesPlistPath, Path.GetFileName(plistToOpen));
                            IEFileSystemItem plistFSI = IEFileSystemItem.GetFileSystemItemWithDisplayPath(plistPath);
                            if (plistFSI != null)
                            {
                                // Reads the whole file, from offset 0 to its length.
                                byte[] plistData = plistFSI.ReadBytes(0, (int)plistFSI.FileLength.Value);
                                byte[] xmlData = null;

                                // The XML result comes back through xmlData, which the plist
                                // parser reads next.
                                BinaryPlist.bplist2xml(plistData, plistData.Length, out xmlData, false);
                                
                                // Parse the plist
                                Dictionary<string, object> plistDict = MPiTunesLibrary.ConvertPlistStringToDictionaryOrArray(xmlData) as Dictionary<string, object>;

                                // Get a track object and add it to our library
                                MPMediaTrack track = new MPMediaTrack(_parentDDM, MPDatabaseType.PurchasesFolder);
                                track.isPurchased = true;

                                // Now, assign its properties (based on the contents of the dictionary)
                                Dictionary<string, object> dlDict = plistDict[KEY__DOWNLOAD_INFO] as Dictionary<string, object>;

                                // Presence is checked in dlDict, and the values below are read
                                // from dlDict as well.
                                if (dlDict != null && dlDict.ContainsKey(KEY__ITEM_NAME))
                                {
                                    // The track object is created first but is only added to the
                                    // list inside this branch, so plists without itemName produce
                                    // nothing.
                                    track.name = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__ITEM_NAME, dlDict);

                                    string artworkFilename = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__ARTWORK_ASSET_FILENAME, dlDict);
                                    if (!String.IsNullOrEmpty(artworkFilename))
                                    {
                                        // The artwork and media paths are stored relative to the
                                        // media root with a "Purchases/" prefix.
                                        track.artworkFilePath = "Purchases/" + artworkFilename;
                                    }

                                    // Read with the indexer without a presence check, so a
                                    // download-info dictionary lacking mediaAssetFilename throws,
                                    // and the outer catch logs it and skips this purchase.
                                    object tArtworkAssetFilename = dlDict[KEY__MEDIA_ASSET_FILENAME];

                                    string mediaAssetFilename = tArtworkAssetFilename as String;
                                    if (!String.IsNullOrEmpty(mediaAssetFilename))
                                    {
                                        track.fileSource = "Purchases/" + mediaAssetFilename;
                                    }

                                    string purchaseDate = null;
                                    if (dlDict.ContainsKey(KEY__PURCHASE_DATE))
                                    {
                                        purchaseDate = dlDict[KEY__PURCHASE_DATE] as string;
                                        if (!String.IsNullOrEmpty(purchaseDate))
                                        {
                                            // First let's set up our dateAdded since it functions as yet another flatened value
                                            DateTime.TryParse(purchaseDate, out track.dateAdded);
                                            track.dateLastModified = track.dateAdded;
                                        }
                                    }
                                
                                    if (dlDict.ContainsKey(KEY__TRACK_PERSISTENT_ID))
                                    {
                                        // Parses the decimal string as an unsigned 64-bit value
                                        // and keeps the same bits as a signed long. Example:
                                        // "18446744073709551615" becomes -1, and any value above
                                        // long.MaxValue turns negative.
                                        track.trackIDNum = System.BitConverter.ToInt64(BitConverter.GetBytes(UInt64.Parse(dlDict[KEY__TRACK_PERSISTENT_ID] as string)), 0);
                                    }

                                    if (dlDict.ContainsKey(KEY__ARTIST_NAME))
                                    {
                                        track.artist = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__ARTIST_NAME, dlDict);
                                    }

                                    if (dlDict.ContainsKey(KEY__BIT_RATE))
                                    {
                                        // Convert.ToInt32 accepts boxed numbers and numeric
                                        // strings. A value it cannot convert throws, and the whole
                                        // purchase is skipped. The same applies to the numeric
                                        // fields below.
                                        track.bitRate = System.Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__BIT_RATE, dlDict));
                                    }

                                    if (dlDict.ContainsKey(KEY__DISC_COUNT))
                                    {
                                        track.discCount = System.Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__DISC_COUNT, dlDict));
                                    }

                                    if (dlDict.ContainsKey(KEY__DISC_NUMBER))
                                    {
                                        track.discNumber = System.Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__DISC_NUMBER, dlDict));
                                    }

                                    if (dlDict.ContainsKey(KEY__DURATION))
                                    {
                                        track.duration = System.Convert.ToDouble(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__DURATION, dlDict));
                                    }

                                    if (dlDict.ContainsKey(KEY__GENRE))
                                    {
                                        track.genre = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__GENRE, dlDict);
                                    }

                                    if (dlDict.ContainsKey(KEY__KIND))
                                    {
                                        track.fileType = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__KIND, dlDict);
                                    }

                                    if (dlDict.ContainsKey(KEY__SAMPLE_RATE))
                                    {
                                        track.sampleRate = System.Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__SAMPLE_RATE, dlDict));
                                    }

                                    if (dlDict.ContainsKey(KEY__TRACK_COUNT))
                                    {
                                        track.totalTracksInAlbum = System.Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__TRACK_COUNT, dlDict));
                                    }

                                    if (dlDict.ContainsKey(KEY__TRACK_NUMBER))
                                    {
                                        track.trackNumberInAlbum = System.Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__TRACK_NUMBER, dlDict));
                                    }

                                    if (dlDict.ContainsKey(KEY__PLAYLIST_NAME))
                                    {
                                        track.album = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__PLAYLIST_NAME, dlDict);
                                    }

                                    if (dlDict.ContainsKey(KEY__YEAR))
                                    {
                                        // Convert.ToUInt32 throws on a negative or out-of-range
                                        // year, which skips this purchase.
                                        track.year = System.Convert.ToUInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__YEAR, dlDict));
                                    }

                                    // Set up the media type
                                    switch (track.fileType)
                                    {
                                        // The kind string is compared exactly. A null or unlisted
                                        // fileType falls through to default, which changes
                                        // nothing.
                                        case PURCHASES_MEDIA_TYPE__SONG:
                                            track.TrackType = MPMediaTrackType.Music;
                                            break;
                                        case PURCHASES_MEDIA_TYPE__AUDIO_BOOK:
                                            track.TrackType = MPMediaTrackType.AudioBook;
                                            break;
                                        case PURCHASES_MEDIA_TYPE__MUSIC_VIDEO:
                                            track.TrackType = MPMediaTrackType.MusicVideo;
                                            break;
                                        default:
                                            break;
                                    }

                                    Dictionary<string, object> assetInfoDict = null;
                                    if (plistDict.ContainsKey(KEY__ASSET_INFO))
                                    {
                                        assetInfoDict = plistDict[KEY__ASSET_INFO] as Dictionary<string, object>;
                                    }

                                    if (assetInfoDict != null)
                                    {
                                        // The "file-size" indexer throws if the key is missing. A
                                        // value that is not a number leaves byteSize at 0 through
                                        // TryParse.
                                        UInt64.TryParse(assetInfoDict[KEY__FILE_SIZE] as String, out track.byteSize);
                                    }

                                    // Lastly, add this track to our list
                                    purchasesPlistList.Add(track);
                                }

                                // Clears the local references to the buffers before the next file.
                                plistData = null;
                                xmlData = null;
                            }
                        }
                        catch (Exception exc)
                        {
                            // Failures are logged per file at Warning level, and the loop
                            // continues with the next plist.
                            LogViewer.LogEvent((int)LogCategory.Warning, exc.ToString());
                        }
                    }

                    // Removes the progress item once every plist has been tried.
                    MPStatusManager.RemoveItem(statusItem);
                }
            });

            return purchasesPlistList;
        }
    }
}
