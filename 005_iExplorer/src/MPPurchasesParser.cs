/*
 * Builds a list of purchased media tracks from the per-item property lists in the device's
 * Media/Purchases folder. GetPurchases runs its whole scan inside a blocking IETask and returns
 * the list only after that task finishes. Each plist is read through the device, converted from
 * binary to XML, parsed into a dictionary, and mapped field by field onto a new MPMediaTrack
 * marked as purchased. A failure on one file is reported to BugTracker and only that file is
 * skipped, so the rest of the folder still loads.
 */
using iExplorer.Utilities;
using SharpRaven.Data;
using System.Collections.Generic;
using System;
using System.Data.SQLite;
using System.IO;
using System.Linq;

namespace iExplorer
{
    public sealed class MPPurchasesParser
    {
        /// <summary>
        /// Supplies the device root item and its AFC service used to find and read the purchase
        /// files; set once by the constructor.
        /// </summary>
        IEDeviceDatabaseManager _parentDDM;

        /// <summary>
        /// Values of the kind entry that the media type switch turns into track types.
        /// </summary>
        const string PURCHASES_MEDIA_TYPE__SONG = "song";
        const string PURCHASES_MEDIA_TYPE__AUDIO_BOOK = "book";
        const string PURCHASES_MEDIA_TYPE__MUSIC_VIDEO = "music-video";

        /// <summary>
        /// Key names looked up in the purchase dictionaries; downloadInfo and asset-info are read
        /// from the root dictionary, and the rest from whichever dictionary is chosen to hold the
        /// item fields.
        /// </summary>
        const string KEY__BIT_RATE = "bitRate";
        const string KEY__DISC_COUNT = "discCount";
        const string KEY__TRACK_COUNT = "trackCount";
        const string KEY__TRACK_NUMBER = "trackNumber";
        const string KEY__DISC_NUMBER = "discNumber";
        const string KEY__YEAR = "year";
        const string KEY__ITEM_NAME = "itemName";
        const string KEY__GENRE = "genre";
        const string KEY__ARTIST_NAME = "artistName";
        const string KEY__PLAYLIST_NAME = "playlistName";
        const string KEY__DURATION = "duration";
        const string KEY__SAMPLE_RATE = "sampleRate";
        const string KEY__ASSET_INFO = "asset-info";
        const string KEY__FILE_SIZE = "file-size";
        const string KEY__DOWNLOAD_INFO = "com.apple.iTunesStore.downloadInfo";
        const string KEY__ARTWORK_ASSET_FILENAME = "artworkAssetFilename";
        const string KEY__MEDIA_ASSET_FILENAME = "mediaAssetFilename";
        const string KEY__TRACK_PERSISTENT_ID = "trackPersistentID";
        const string KEY__KIND = "kind";
        const string KEY__PURCHASE_DATE = "purchaseDate";

        public MPPurchasesParser(IEDeviceDatabaseManager parent)
        {
            _parentDDM = parent;
        }

        /// <summary>
        /// Returns an empty list when the Purchases folder is absent or when no plist carries an
        /// itemName; otherwise one track per plist that parsed and had itemName, in the order the
        /// device lists the files.
        /// </summary>
        public List<MPMediaTrack> GetPurchases()
        {
            var purchasesPlistList = new List<MPMediaTrack>();

            // Used both for the folder existence check and, joined with each file name, to look up
            // each plist's FileSystemItem.
            string purchasesPlistPath = _parentDDM.DeviceRootFSI.DisplayPath.UriCombine("Media", "Purchases");

            // StartNewAndWait blocks, so purchasesPlistList is fully filled by the time the return
            // below runs.
            Tasks.IETask.StartNewAndWait("Loading purchases...", () =>
            {
                // A missing folder just ends the task body, leaving the list empty rather than
                // throwing.
                if (FileSystemItem.FileSystemItemWithDisplayPath(purchasesPlistPath) == null)
                {
                    return;
                }

                // Keeps entries with a .plist extension and drops the one whose path without
                // extension is StorePurchasesInfo.
                var allPurchasesPlists = _parentDDM.DeviceRootFSI.Device.ServiceAFC.GetDeviceFile("Purchases").GetChildPaths()
                    .Where(x => Path.GetExtension(x) == ".plist" && Path.ChangeExtension(x, null) != "StorePurchasesInfo");

                allPurchasesPlists.Count();
                double progress = 1;

                foreach (var plistFileName in allPurchasesPlists)
                {
                    progress++;

                    // The try wraps each file separately, so an exception from reading, parsing or
                    // any Parse or Convert call below drops only the current item.
                    try
                    {
                        var fsi = FileSystemItem.FileSystemItemWithDisplayPath(purchasesPlistPath.UriCombine(Path.GetFileName(plistFileName)));

                        if (fsi != null)
                        {
                            // Reads the whole file in one call, with the file length narrowed to
                            // int for the byte count.
                            var fsiBytes = fsi.ReadBytes(0, (int)fsi.FileLength.Value);
                            byte[] xmlBytes;
                            // The bytes are converted from binary plist to XML before
                            // ConvertPlistStringToDictionaryOrArray parses them.
                            BinaryPlist.bplist2xml(fsiBytes, fsiBytes.Length, out xmlBytes);

                            var dict = MPiTunesLibrary.ConvertPlistStringToDictionaryOrArray(xmlBytes) as Dictionary<string, object>;
                            var newPurchasedMediaItem = new MPMediaTrack(_parentDDM, MPDatabaseType.PurchasesFolder) { isPurchased = true };

                            var dictPurchaseInfoRaw = dict.ValueOrDefault(KEY__DOWNLOAD_INFO) as Dictionary<string, object>;

                            // Chooses where the item fields live: the nested downloadInfo
                            // dictionary when it has an itemName, otherwise the root dictionary
                            // when it has one, otherwise null. For example, a file whose root has
                            // itemName but no downloadInfo is read from the root, and a file with
                            // neither adds no track.
                            var dictPurchaseInfo =
                                (dictPurchaseInfoRaw != null) && (dictPurchaseInfoRaw.ValueOrDefault(KEY__ITEM_NAME) != null) ?
                                dictPurchaseInfoRaw : (dict.ContainsKey(KEY__ITEM_NAME) ? dict : null);
                            // Every field below comes from the dictionary chosen above; a file
                            // without itemName is skipped without being reported.
                            if (dictPurchaseInfo != null && dictPurchaseInfo.ContainsKey(KEY__ITEM_NAME))
                            {
                                newPurchasedMediaItem.name = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__ITEM_NAME, dictPurchaseInfo);

                                //Artwork
                                var artworkAssetFilename = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__ARTWORK_ASSET_FILENAME, dictPurchaseInfo);
                                if (!String.IsNullOrEmpty(artworkAssetFilename))
                                {
                                    // Paths are stored with the folder name in front, so an
                                    // artworkAssetFilename of "x.jpg" becomes "Purchases/x.jpg".
                                    newPurchasedMediaItem.artworkFilePath = "Purchases/" + artworkAssetFilename;
                                }

                                //File Source
                                string mediaAssetFilename = dictPurchaseInfo.ValueOrDefault(KEY__MEDIA_ASSET_FILENAME) as string;
                                if (!String.IsNullOrEmpty(mediaAssetFilename))
                                {
                                    newPurchasedMediaItem.fileSource = "Purchases/" + mediaAssetFilename;
                                }

                                //Dates
                                DateTime tempDate;
                                // An absent or unparsable purchaseDate leaves both dates unset
                                // instead of failing the item; when it parses, the same value
                                // fills date added and date last modified.
                                if (DateTime.TryParse(dictPurchaseInfo.ValueOrDefault(KEY__PURCHASE_DATE) as string, out tempDate))
                                {
                                    newPurchasedMediaItem.dateAdded = tempDate;
                                    newPurchasedMediaItem.dateLastModified = tempDate;
                                }

                                //TrackID
                                if (dictPurchaseInfo.ContainsKey(KEY__TRACK_PERSISTENT_ID))
                                {
                                    // The persistent ID is an unsigned decimal string; parsing it
                                    // as UInt64 and reading its eight bytes back as Int64 keeps
                                    // the bit pattern, so 18446744073709551615 becomes -1. A
                                    // non-numeric string throws and the catch drops the item.
                                    newPurchasedMediaItem.trackIDNum = BitConverter.ToInt64(BitConverter.GetBytes(UInt64.Parse(dictPurchaseInfo[KEY__TRACK_PERSISTENT_ID] as string)), 0);
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__ARTIST_NAME))
                                {
                                    newPurchasedMediaItem.artist = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__ARTIST_NAME, dictPurchaseInfo);
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__BIT_RATE))
                                {
                                    // Convert.ToInt32 accepts numeric and string values alike; an
                                    // unconvertible value throws and drops the whole item, not
                                    // just this field.
                                    newPurchasedMediaItem.bitRate = Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__BIT_RATE, dictPurchaseInfo));
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__DISC_COUNT))
                                {
                                    newPurchasedMediaItem.discCount = Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__DISC_COUNT, dictPurchaseInfo));
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__DISC_NUMBER))
                                {
                                    newPurchasedMediaItem.discNumber = Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__DISC_NUMBER, dictPurchaseInfo));
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__DURATION))
                                {
                                    newPurchasedMediaItem.duration = Convert.ToDouble(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__DURATION, dictPurchaseInfo));
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__GENRE))
                                {
                                    newPurchasedMediaItem.genre = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__GENRE, dictPurchaseInfo);
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__KIND))
                                {
                                    newPurchasedMediaItem.fileType = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__KIND, dictPurchaseInfo);
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__SAMPLE_RATE))
                                {
                                    newPurchasedMediaItem.sampleRate = Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__SAMPLE_RATE, dictPurchaseInfo));
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__TRACK_COUNT))
                                {
                                    newPurchasedMediaItem.totalTracksInAlbum = Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__TRACK_COUNT, dictPurchaseInfo));
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__TRACK_NUMBER))
                                {
                                    newPurchasedMediaItem.trackNumberInAlbum = Convert.ToInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__TRACK_NUMBER, dictPurchaseInfo));
                                }

                                // playlistName is the key that fills the album field.
                                if (dictPurchaseInfo.ContainsKey(KEY__PLAYLIST_NAME))
                                {
                                    newPurchasedMediaItem.album = ParserUtilities.SafelyGetValueFromDictionaryKeyAsString(KEY__PLAYLIST_NAME, dictPurchaseInfo);
                                }

                                if (dictPurchaseInfo.ContainsKey(KEY__YEAR))
                                {
                                    // Year is converted to an unsigned value, so a negative year
                                    // throws and drops the item.
                                    newPurchasedMediaItem.year = Convert.ToUInt32(ParserUtilities.SafelyGetValueFromDictionaryKey(KEY__YEAR, dictPurchaseInfo));
                                }

                                //Media Type
                                switch (newPurchasedMediaItem.fileType)
                                {
                                    // Compares the kind string exactly and case-sensitively;
                                    // "song" gives Music, and any other kind reaches the default,
                                    // which leaves TrackType unchanged.
                                    case PURCHASES_MEDIA_TYPE__SONG:
                                        newPurchasedMediaItem.TrackType = MPMediaTrackType.Music;
                                        break;
                                    case PURCHASES_MEDIA_TYPE__AUDIO_BOOK:
                                        newPurchasedMediaItem.TrackType = MPMediaTrackType.AudioBook;
                                        break;
                                    case PURCHASES_MEDIA_TYPE__MUSIC_VIDEO:
                                        newPurchasedMediaItem.TrackType = MPMediaTrackType.MusicVideo;
                                        break;
                                    default:
                                        break;
                                }

                                // asset-info is taken from the root dictionary even when the other
                                // fields came from downloadInfo.
                                Dictionary<string, object> assetInfo = dict.ValueOrDefault(KEY__ASSET_INFO) as Dictionary<string, object>;
                                // file-size is expected as a string; when asset-info or the entry
                                // is missing or not numeric, TryParse writes 0 into byteSize.
                                UInt64.TryParse(assetInfo?.ValueOrDefault(KEY__FILE_SIZE) as string, out newPurchasedMediaItem.byteSize);

                                // The track is added only after every field is set, so a throw
                                // anywhere above leaves nothing half-built in the list.
                                purchasesPlistList.Add(newPurchasedMediaItem);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Reports the failure and moves on to the next plist.
                        BugTracker.CaptureException(ex, ErrorLevel.Error, null);
                    }
                }
            });

            return purchasesPlistList;
        }
    }
}
