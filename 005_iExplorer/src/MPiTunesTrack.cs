/*
 * Carries one track's fields, filled either from an iTunes library entry or from an audio file
 * found in a Ringtones or Voice Memos folder, for matching against device tracks. Every property
 * is a plain get/set over its field.
 */
using System;

namespace iExplorer
{
    public class MPiTunesTrack
    {
        /// <summary>
        /// Text fields from the library are HTML-decoded before they are stored here; for scanned
        /// files, title is the file name without its extension.
        /// </summary>
        string title;
        string artist;
        string genre;
        string album;
        /// <summary>
        /// Local file path, set from a decoded file URL or directly from a scanned file; the
        /// matcher checks it with File.Exists.
        /// </summary>
        string location;
        string kind;
        string type;
        /// <summary>
        /// Kept as text because the library reader returns plist integers as strings.
        /// </summary>
        string trackID;
        string persistentID;
        string comments;
        int size;
        /// <summary>
        /// Holds the plist Track Type text, or "File" for scanned folder entries; the matcher
        /// treats "Remote" specially.
        /// </summary>
        string trackType;
        /// <summary>
        /// Set for files found under the Ringtones folder, while isVoiceMemo is set for files under
        /// Voice Memos; the scan never sets both on one track.
        /// </summary>
        bool isRingtone;
        bool isVoiceMemo;

        internal string Title
        {
            get
            {
                return title;
            }
            set
            {
                title = value;
            }
        }

        internal string Artist
        {
            get
            {
                return artist;
            }
            set
            {
                artist = value;
            }
        }

        internal string Genre
        {
            get
            {
                return genre;
            }
            set
            {
                genre = value;
            }
        }

        internal string Album
        {
            get
            {
                return album;
            }
            set
            {
                album = value;
            }
        }

        internal string Location
        {
            get
            {
                return location;
            }
            set
            {
                location = value;
            }
        }

        internal string Kind
        {
            get
            {
                return kind;
            }
            set
            {
                kind = value;
            }
        }

        internal string Type
        {
            get
            {
                return type;
            }
            set
            {
                type = value;
            }
        }

        internal string TrackID
        {
            get
            {
                return trackID;
            }
            set
            {
                trackID = value;
            }
        }
        internal string PersistentID
        {
            get
            {
                return persistentID;
            }
            set
            {
                persistentID = value;
            }
        }

        internal string Comments
        {
            get
            {
                return comments;
            }
            set
            {
                comments = value;
            }
        }

        internal int Size
        {
            get
            {
                return size;
            }
            set
            {
                size = value;
            }
        }

        internal string TrackType
        {
            get
            {
                return trackType;
            }
            set
            {
                trackType = value;
            }
        }

        internal bool IsRingtone
        {
            get
            {
                return isRingtone;
            }
            set
            {
                isRingtone = value;
            }
        }

        internal bool IsVoiceMemo
        {
            get
            {
                return isVoiceMemo;
            }
            set
            {
                isVoiceMemo = value;
            }
        }
        
    }
}
