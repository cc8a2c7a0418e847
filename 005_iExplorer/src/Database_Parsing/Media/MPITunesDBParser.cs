/*
 * Reads an iTunesDB binary file from the device's local cache and fills the device database
 * manager's media collection with tracks and playlists. ParserThreadStart opens the file into the
 * shared br reader, and the record readers consume it in strict stream order. ReadMHBD walks the
 * top-level sections, handing song sections to find_lib_mhits and playlist sections to
 * find_playlists. Each record is read as a fixed run of fields, then the rest is skipped using the
 * header or total length the record declares, so the reader lands at the next record. Length
 * fields that run past the end of the file raise EndOfStreamException through ensureAvailable, and
 * an exception in the parse marks the library as failed to load.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Data.SQLite;
using System.Windows;
using System.Windows.Controls;
namespace iExplorer.Database_Parsing.Media
{
    class MPITunesDBParser
    {
        /// <summary>
        /// Device root whose media library manager receives the parsed collection and whose display
        /// name is set from the master playlist.
        /// </summary>
        IEDeviceRootFSI _devRootFSI;
        /// <summary>
        /// Reader over the open iTunesDB file, set by ParserThreadStart; the record readers below
        /// all read from it, so they only work while a parse is under way.
        /// </summary>
        BinaryReader br;
        public MPITunesDBParser(IEDeviceRootFSI devRootFSI)
        {
            _devRootFSI = devRootFSI;
        }

        /// <summary>
        /// Parses on the caller's thread; the caller runs the steps that follow a parse.
        /// </summary>
        public void StartParser() => ParserThreadStart();

        /// <summary>
        /// Runs the same parse on a new thread and returns at once; callers learn it finished from
        /// MediaLibraryDBStatus, which ParserThreadStart sets to Loaded or FailedToLoad.
        /// </summary>
        public void BeginParsing()
        {
            System.Threading.Thread tdb = new System.Threading.Thread(ParserThreadStart);
            tdb.Start();
        }

        string millisToTime(long millis)
        {
            string timeRet = "";
            int numSeconds = 0;
            int numMinutes = 0;
            numSeconds = (int)(millis / 60000 - millis / 60000 % 1);
            if (numSeconds > 59)
            {
                numMinutes = numSeconds / 60 - numSeconds / 60 % 1;
                timeRet = numMinutes + ":";
                numSeconds = numSeconds % 60;
                if (numSeconds < 10)
                {
                    timeRet = timeRet + "0" + numSeconds.ToString() + ":";
                }
                else
                {
                    timeRet = timeRet + numSeconds.ToString() + ":";
                }
            }
            dynamic milliseconds = (millis % 60000 - millis % 60000 % 1000) / 1000;
            string temp = null;

            if (milliseconds < 10)
            {
                temp = "0" + milliseconds;
            }
            else
            {
                temp = milliseconds.ToString();
            }
            if (numMinutes == 0)
            {
                timeRet = numSeconds + ":" + temp;
            }
            else
            {
                timeRet += temp;
            }
            return timeRet;
        }

        /// <summary>
        /// Reads totalSongCount track records in sequence and builds one MPMediaTrack from each
        /// record's fixed header and its string children. MediaTracks is replaced with the finished
        /// list only after every record is read, so a failure part way leaves the collection's
        /// track list unassigned by this call.
        /// </summary>
        void find_lib_mhits(uint totalSongCount)
        {
            List<MPMediaTrack> muslib = new List<MPMediaTrack>();

            // Every record takes more than one byte, so a count larger than the bytes left is
            // rejected before the ID array is sized from it.
            ensureAvailable(totalSongCount);
            int[] trackIDints = new int[totalSongCount];
            for (int mhit = 0; mhit < totalSongCount; mhit++)
            {
                MPMediaTrack fsiMediaTrack = new MPMediaTrack(_devRootFSI.FSIMediaLibrary.DeviceDatabaseManager,
                    MPDatabaseType.iTunesDB);
                br.ReadChars(4);
                uint header_length = br.ReadUInt32();
                uint total_length = br.ReadUInt32();
                uint mhodChildren = br.ReadUInt32();
                fsiMediaTrack.trackIDNum = br.ReadUInt32();
                trackIDints[mhit] = (int)fsiMediaTrack.trackIDNum;
                uint visible = br.ReadUInt32();
                uint filetype = br.ReadUInt32();
                byte[] skipthis = br.ReadBytes(3);
                // Stored as 20 per star; tracks keep whole stars, as the other library readers give them.
                fsiMediaTrack.rating = br.ReadByte() / 20u;
                uint lastModified = br.ReadUInt32();
                fsiMediaTrack.byteSize = br.ReadUInt32();
                fsiMediaTrack.timeInMillis = br.ReadUInt32();
                fsiMediaTrack.trackNumberInAlbum = (int)br.ReadUInt32();
                fsiMediaTrack.totalTracksInAlbum = (int)br.ReadUInt32();
                fsiMediaTrack.year = br.ReadUInt32();
                fsiMediaTrack.bitRate = (int)br.ReadUInt32();
                skipthis = br.ReadBytes(20);
                fsiMediaTrack.playCount = br.ReadUInt32();
                skipthis = br.ReadBytes(20);
                // Date added is stored as seconds counted from the start of 1904, so a stored
                // 86400 becomes 2 January 1904.
                DateTime epoc = new DateTime(1904, 1, 1, 0, 0, 0, 0);
                fsiMediaTrack.dateAdded = epoc.AddSeconds(br.ReadUInt32());
                skipthis = br.ReadBytes(68);
                bool active = br.ReadByte() == 0 ? true : false;
                bool flag2 = br.ReadByte() == 0 ? true : false;
                skipthis = br.ReadBytes(30);
                fsiMediaTrack.mediaType = (int)br.ReadUInt32(); //media type;
                // The fixed fields read so far total 212 bytes, from the tag through the media
                // type, so this skips the rest of the declared header; a 244-byte header leaves 32
                // bytes to skip.
                skipthis = readBoundedBytes((int)header_length - 212);

                // A record with zero children runs no iterations here.
                for (int mhodRun = 0; mhodRun < mhodChildren; mhodRun++)
                {
                    // Each child record starts with a 16-byte prefix: tag, header length, total
                    // length and type.
                    br.ReadChars(4);
                    uint mhodheader_length = br.ReadUInt32();
                    uint mhodtotal_length = br.ReadUInt32();
                    uint mhodtype = br.ReadUInt32();
                    // Types 1 to 6, 8 and 12 carry a string; type 0 also passes this test and has
                    // its string bytes skipped by the default case.
                    if ((mhodtype < 7) | (mhodtype == 8) | (mhodtype == 12))
                    {
                        // After the 16-byte prefix, these 12 bytes, the 4-byte length and 8 more
                        // bytes put the string 40 bytes into the record.
                        skipthis = br.ReadBytes(12);
                        uint stringLength = br.ReadUInt32();
                        skipthis = br.ReadBytes(8); //unknown values


                        switch (mhodtype)
                        {
                            case 1:
                                fsiMediaTrack.name = readMHODstring(stringLength);
                                break;
                            case 2:
                                // Stored paths use colons as separators, so a path :a:b.mp3
                                // becomes \a\b.mp3.
                                fsiMediaTrack.fileSource = readMHODstring(stringLength).Replace(":", @"\");
                                break;
                            case 3:
                                fsiMediaTrack.album = readMHODstring(stringLength);
                                break;
                            case 4:
                                fsiMediaTrack.artist = readMHODstring(stringLength);
                                break;
                            case 5:
                                fsiMediaTrack.genre = readMHODstring(stringLength);
                                break;
                            case 6:
                                // The type string decides isPurchased here and isProtected after
                                // the loop, both by plain substring tests.
                                fsiMediaTrack.fileType = readMHODstring(stringLength);
                                if (fsiMediaTrack.fileType.Contains("Purchased"))
                                {
                                    fsiMediaTrack.isPurchased = true;
                                }
                                break;
                            case 8:
                                fsiMediaTrack.comment = readMHODstring(stringLength);
                                break;
                            case 12:
                                fsiMediaTrack.composer = readMHODstring(stringLength);
                                break;
                            default:
                                skipthis = readBoundedBytes((int)stringLength);
                                break;

                        }
                    }
                    else
                    {
                        // Records without a string are skipped whole: their total length less the
                        // 16 bytes already read.
                        skipthis = readBoundedBytes((int)mhodtotal_length - 16);
                    }
                }
                // A track with no type 6 record (such as one with no children) is not protected.
                fsiMediaTrack.isProtected = fsiMediaTrack.fileType != null && fsiMediaTrack.fileType.Contains("Protected");

                muslib.Add(fsiMediaTrack);
            }
            _devRootFSI.FSIMediaLibrary.DeviceDatabaseManager.MediaCollection.MediaTracks = muslib;
        }



        /// <summary>
        /// Reads one data object under a playlist header. Type 1 holds the name, which starts 40
        /// bytes in (16 read, 24 skipped), so total_length - 40 is the name's byte count. Type 50
        /// marks the playlist as smart, and every other type is skipped past its 16-byte prefix.
        /// </summary>
        void readMHYPDataObj(MPMediaPlaylist pl)
        {
            br.ReadChars(4);
            uint header_length = br.ReadUInt32();
            uint total_length = br.ReadUInt32();
            uint plDataType = br.ReadUInt32();
            if (plDataType == 1)
            {
                byte[] skipthis = br.ReadBytes(24);
                pl.name = readMHODstring(total_length - 40);
            }
            else if (plDataType == 50)
            {
                pl.categoryPlaylistType = MPMediaPlaylistType.Smart;
                pl.isSmartPlaylist = true;
                byte[] skipthis = readBoundedBytes((int)total_length - 16);
            }
            else
            {
                byte[] skipthis = readBoundedBytes((int)total_length - 16);
            }
        }

        /// <summary>
        /// Decodes stringLength / 2 UTF-16 little-endian code units one at a time after checking
        /// they remain; a 10-byte length yields five characters.
        /// </summary>
        string readMHODstring(uint stringLength)
        {
            ensureAvailable((long)(stringLength / 2) * 2);
            string ret = "";
            for (int i = 0; i < stringLength / 2; i++)
            {
                ret += Encoding.Unicode.GetString(br.ReadBytes(2));
            }
            return ret;
        }

        /// <summary>
        /// Throws EndOfStreamException when fewer than byteCount bytes remain; with 100 bytes left,
        /// a request for 101 throws and one for 100 passes.
        /// </summary>
        void ensureAvailable(long byteCount)
        {
            if (byteCount > br.BaseStream.Length - br.BaseStream.Position)
            {
                throw new EndOfStreamException();
            }
        }

        /// <summary>
        /// Length-checked ReadBytes, used for skips whose count comes from a length field in the
        /// file.
        /// </summary>
        byte[] readBoundedBytes(int count)
        {
            ensureAvailable(count);
            return br.ReadBytes(count);
        }

        /// <summary>
        /// Reads one track entry of a playlist: 28 bytes of fixed fields with the track ID in the
        /// last four. It then skips the rest, using the third field read as the entry's length, so
        /// a value of 76 skips 48 bytes.
        /// </summary>
        long readMHIP()
        {
            long ipTrackID = -1;
            uint header_length = br.ReadUInt32();
            uint total_length = br.ReadUInt32();
            uint mhodInt = br.ReadUInt32();
            uint plDataType = br.ReadUInt32();
            byte[] skipthis = br.ReadBytes(8);
            ipTrackID = br.ReadUInt32();
            skipthis = readBoundedBytes((int)mhodInt - 28);
            return ipTrackID;
        }

        /// <summary>
        /// Reads totalPlaylists playlist records, each a header, then its data objects, then one
        /// track entry per track, in that stream order. MediaPlaylists is replaced with the result
        /// once all are read.
        /// </summary>
        void find_playlists(uint totalPlaylists)
        {
            List<MPMediaPlaylist> playListList = new List<MPMediaPlaylist>();
            // A list with zero playlists runs no iterations here.
            for (int mhyp = 0; mhyp < totalPlaylists; mhyp++)
            {
                MPMediaPlaylist playlist = new MPMediaPlaylist(_devRootFSI.FSIMediaLibrary.DeviceDatabaseManager,MPMediaPlaylistType.User);
                br.ReadChars(4);
                uint header_length = br.ReadUInt32();
                uint total_length = br.ReadUInt32();
                uint mhodChildren = br.ReadUInt32();
                uint numTracks = br.ReadUInt32();
                // The byte after the 20 header bytes read above flags the master list, which is
                // filed as the Music category.
                if (br.ReadByte() == 1)
                {
                    playlist.categoryPlaylistType = MPMediaPlaylistType.Music;
                    playlist.isMasterList = true;
                }
                // Twenty-one bytes of the header have been read at this point, so the rest of
                // header_length is skipped.
                byte[] skipthis = readBoundedBytes((int)header_length - 21);
                playlist.numberOfTracks = (int)numTracks;

                for (int mhodRun= 0; mhodRun < mhodChildren; mhodRun++)
                {
                    readMHYPDataObj(playlist);
                }
                List<long> trackIDs = new List<long>();
                for (int i = 0; i < numTracks; i++)
                {
                    trackIDs.Add(readMHIP());
                }
                // Track IDs keep the order in which the entries are stored.
                playlist.trackIDs = trackIDs.ToArray();
                if (playlist.isMasterList)
                {
                    // The master list's name becomes the device's display name with characters
                    // invalid in file names removed, and the change is announced so bound views
                    // refresh; if several lists are flagged master, the last one read wins.
                    _devRootFSI._displayName  = iExplorer.Utilities.MPUtilities.RemoveInvalidFileSystemCharactersFromFileName( playlist.name);
                    _devRootFSI.NotifyPropertyChanged("DisplayName");
                }
                playListList.Add(playlist);
            }
            _devRootFSI.FSIMediaLibrary.DeviceDatabaseManager.MediaCollection.MediaPlaylists = playListList;
        }

        /// <summary>
        /// Reads the database header, then each top-level section in turn; song and playlist
        /// sections are parsed into the collection and other section types are skipped by their
        /// declared length.
        /// </summary>
        void ReadMHBD()
        {
            br.ReadChars(4);
            uint headerLength = br.ReadUInt32();
            uint totalLength = br.ReadUInt32();
            byte[] skipthis = br.ReadBytes(8); //skip 8 bytes must be unknown values.
            uint mhblist = br.ReadUInt32();
            // The header fields read so far total 24 bytes: tag, two lengths, 8 skipped bytes and
            // the section count.
            skipthis = readBoundedBytes((int)headerLength - 24);

            for (int section = 0; section <= (mhblist - 1); section++)
            {
                br.ReadChars(4);
                uint secHeadLength = br.ReadUInt32();
                uint sectionLength = br.ReadUInt32();
                uint section_type = br.ReadUInt32();
                // Section headers hold 16 bytes of tag, lengths and type, plus padding up to
                // secHeadLength.
                skipthis = readBoundedBytes((int)secHeadLength - 16);
                switch (section_type)
                {
                    case 1:     //gather songs
                        // A song section opens with a list header whose third field is the track
                        // count; its first 12 bytes are read here and the remainder skipped.
                        br.ReadChars(4);
                        uint mhhHeader_length = br.ReadUInt32();
                        uint totalSongCount = br.ReadUInt32();
                        readBoundedBytes((int)mhhHeader_length - 12);
                        find_lib_mhits(totalSongCount);
                        break;
                    case 2:     //gather playlists
                        // Playlist sections use the same 12-byte list header, with the playlist
                        // count as its third field.
                        br.ReadChars(4);
                        uint mhlpHeader_length = br.ReadUInt32();
                        uint totalPlaylists = br.ReadUInt32();
                        readBoundedBytes((int)mhlpHeader_length - 12);
                        find_playlists(totalPlaylists);
                        break;
                    default:
                        // sectionLength includes the section header, so the body is sectionLength
                        // minus secHeadLength; for 1000 and 96 that skips 904 bytes.
                        readBoundedBytes((int)(sectionLength - secHeadLength));
                        break;
                }
            }
        }

        /// <summary>
        /// Looks up the iTunesDB file under the device's iTunes control directory and parses its
        /// locally cached copy. A missing file or missing cached path still ends with the status
        /// set to Loaded and the collection untouched. An exception in the parse sets FailedToLoad
        /// and writes the error to the console.
        /// </summary>
        void ParserThreadStart()
        {
            string mediaLibPath = iExplorer.Utilities.MPUtilities.CombineDevicePath(_devRootFSI.ITunesControlDirectoryName, "iTunes/iTunesDB");
            IEFileSystemItem itunesDBFile = _devRootFSI.FSIMedia.GetChildWithPath(mediaLibPath);
            try
            {
                if(itunesDBFile != null)
                {
                    string cachedFileLoc = itunesDBFile.CachedFilePath;
                    if (cachedFileLoc != null)
                    {
                        FileStream fs = new FileStream(cachedFileLoc, FileMode.Open);
                        // Stored into the field so every record reader shares this one stream
                        // position.
                        br = new BinaryReader(fs, System.Text.Encoding.UTF8);
                        ReadMHBD();
                        br.Close();
                        fs.Close();
                    }

                }
                _devRootFSI.FSIMediaLibrary.DeviceDatabaseManager.MediaLibraryDBStatus = IEDeviceDatabaseManager.DatabaseStatus.Loaded;
            }
            catch (Exception ex)
            {
                _devRootFSI.FSIMediaLibrary.DeviceDatabaseManager.MediaLibraryDBStatus = IEDeviceDatabaseManager.DatabaseStatus.FailedToLoad;
                Console.WriteLine("Error parsing iTunesDB database:  " + ex.ToString());
            }
        }
    }
}
