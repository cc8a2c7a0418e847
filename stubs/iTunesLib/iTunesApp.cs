// Stand-in for the iTunes COM server (the iTunesLib types 005's C# program calls), which can't be had here: no iTunes
// and no COM. iTunesApp keeps the library it is given in memory, shared by every iTunesApp of the process as one
// running iTunes would be: it starts with the tracks of the library file at LibraryXMLPath (when there is one),
// AddFile adds a track for an existing file (once per file), CreatePlaylist adds a user playlist, AddTrack puts a
// library track into it; tracks are found again by their persistent IDs and keep the ratings and play counts set
// (the library file is not written back). The interfaces
// that 005_iExplorer/src/iTunesLib/iTunesLib.cs already declares (IITTrack, IITTrackCollection,
// IITPlaylistCollection) are that file's, not written again here; these are the ones it lacks.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Globalization;

namespace iTunesLib
{
    public interface IITObject
    {
    }

    public interface IITPlaylist : IITObject
    {
        IITTrackCollection Tracks { get; }
    }

    public interface IITLibraryPlaylist : IITPlaylist
    {
        IITOperationStatus AddFile(string FilePath);
    }

    public interface IITSource : IITObject
    {
        IITPlaylistCollection Playlists { get; }
    }

    public interface IITOperationStatus
    {
        bool InProgress { get; }
        IITTrackCollection Tracks { get; }
    }

    public class iTunesApp
    {
        static readonly StandInLibrary library = new StandInLibrary(LibraryFilePath());

        public bool ForceToForegroundOnDialog { get; set; }

        public IITLibraryPlaylist LibraryPlaylist => library.Main;

        public IITSource LibrarySource => library;

        /// <summary>Where iTunes keeps its library file: $ITUNES_LIBRARY_XML, else the user's music folder.</summary>
        public string LibraryXMLPath => LibraryFilePath();

        static string LibraryFilePath() =>
            Environment.GetEnvironmentVariable("ITUNES_LIBRARY_XML")
            ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyMusic), "iTunes", "iTunes Music Library.xml");

        public IITPlaylist CreatePlaylist(string playlistName)
        {
            if (string.IsNullOrEmpty(playlistName))
                throw new ArgumentException("A playlist needs a name", nameof(playlistName));
            return library.AddPlaylist(playlistName);
        }

        public void GetITObjectPersistentIDs(ref object iObject, out int highID, out int lowID)
        {
            if (!(iObject is StandInObject item))
                throw new ArgumentException("Not an iTunes object", nameof(iObject));
            highID = item.PersistentHigh;
            lowID = item.PersistentLow;
        }
    }

    abstract class StandInObject
    {
        public int PersistentHigh { get; protected set; }
        public int PersistentLow { get; protected set; }
    }

    sealed class StandInTrack : StandInObject, IITTrack
    {
        public StandInTrack(int id, string location)
            : this(id, location, id, StringComparer.OrdinalIgnoreCase.GetHashCode(location)) { }

        public StandInTrack(int id, string location, int persistentHigh, int persistentLow)
        {
            trackID = id;
            Location = location;
            Name = Path.GetFileNameWithoutExtension(location);
            PersistentHigh = persistentHigh;
            PersistentLow = persistentLow;
        }

        public string Location { get; }
        public string Name { get; set; }
        public int trackID { get; }
        public string Album { get; set; }
        public string Artist { get; set; }
        public int BPM { get; set; }
        public string Comment { get; set; }
        public string Composer { get; set; }
        public int DiscCount { get; set; }
        public int DiscNumber { get; set; }
        public int Finish { get; set; }
        public string Genre { get; set; }
        public int PlayedCount { get; set; }
        public int Rating { get; set; }
        public int Start { get; set; }
        public int TrackCount { get; set; }
        public int TrackNumber { get; set; }
        public int VolumeAdjustment { get; set; }
        public int Year { get; set; }
    }

    /// <summary>A 1-based track list, as iTunes' collections are.</summary>
    sealed class StandInTrackCollection : IITTrackCollection
    {
        readonly List<StandInTrack> tracks;

        public StandInTrackCollection(List<StandInTrack> tracks) { this.tracks = tracks; }

        public int Count { get { lock (tracks) return tracks.Count; } }

        public IITTrack this[int Index]
        {
            get { lock (tracks) return Index >= 1 && Index <= tracks.Count ? tracks[Index - 1] : null; }
        }

        public IITTrack get_ItemByPersistentID(int highID, int lowID)
        {
            lock (tracks)
                return tracks.FirstOrDefault(t => t.PersistentHigh == highID && t.PersistentLow == lowID);
        }

        public IEnumerator GetEnumerator()
        {
            lock (tracks)
                return tracks.ToList().GetEnumerator();
        }
    }

    class StandInPlaylist : StandInObject, IITPlaylist
    {
        protected readonly List<StandInTrack> tracks = new List<StandInTrack>();

        public StandInPlaylist(string name, int high, int low)
        {
            Name = name;
            PersistentHigh = high;
            PersistentLow = low;
        }

        public string Name { get; }

        public IITTrackCollection Tracks => new StandInTrackCollection(tracks);

        /// <summary>Puts a track of the library into this playlist and returns it as the playlist holds it.</summary>
        public IITTrack AddTrack(object iTrackToAdd)
        {
            if (!(iTrackToAdd is StandInTrack track))
                throw new ArgumentException("Not an iTunes track", nameof(iTrackToAdd));
            lock (tracks)
                tracks.Add(track);
            return track;
        }
    }

    sealed class StandInLibraryPlaylist : StandInPlaylist, IITLibraryPlaylist
    {
        int lastTrackID;

        public StandInLibraryPlaylist() : base("Library", 0, 1) { }

        /// <summary>Adds the file to the library (a file already there is not added twice); the import is done when
        /// this returns.</summary>
        public IITOperationStatus AddFile(string FilePath)
        {
            string location = Path.GetFullPath(FilePath);
            if (!File.Exists(location))
                throw new FileNotFoundException("iTunes could not find the file", location);
            StandInTrack track;
            lock (tracks)
            {
                track = tracks.FirstOrDefault(t => string.Equals(t.Location, location, StringComparison.OrdinalIgnoreCase));
                if (track == null)
                {
                    track = new StandInTrack(++lastTrackID, location);
                    tracks.Add(track);
                }
            }
            return new StandInOperationStatus(new List<StandInTrack> { track });
        }

        /// <summary>Reads the tracks of the library file, a plist read as the program reads it (MPiTunesLibrary): its
        /// "Tracks" dict holds a dict per track, with its "Persistent ID" as 16 hex digits and its "Location" as a file
        /// URL, file://localhost/C:/… on Windows. A missing or damaged file gives an empty library.</summary>
        public void LoadLibraryFile(string xmlPath)
        {
            if (!(iExplorer.MPiTunesLibrary.LoadiTunesLibrary(xmlPath) is Dictionary<string, object> top)
                || !(top.TryGetValue("Tracks", out var all) && all is Dictionary<string, object> entries))
                return;
            foreach (var values in entries.Values.OfType<Dictionary<string, object>>())
            {
                string Text(string key) => values.TryGetValue(key, out var v) ? v as string : null;
                int Number(string key) => int.TryParse(Text(key), out var n) ? n : 0;
                string persistentID = Text("Persistent ID") ?? "";
                if (persistentID.Length < 16
                    || !int.TryParse(persistentID.Substring(0, 8), NumberStyles.HexNumber, null, out int high)
                    || !int.TryParse(persistentID.Substring(8, 8), NumberStyles.HexNumber, null, out int low))
                    continue;
                // a track without a file (a remote one) has no location
                string location = Uri.TryCreate(Text("Location")?.Replace("file://localhost/", ""), UriKind.Absolute, out Uri url) ? url.LocalPath : null;
                var track = new StandInTrack(Number("Track ID"), location, high, low)
                {
                    Name = Text("Name"), Artist = Text("Artist"), Album = Text("Album"), Genre = Text("Genre"),
                    PlayedCount = Number("Play Count"), Rating = Number("Rating"),
                };
                tracks.Add(track);
                lastTrackID = Math.Max(lastTrackID, track.trackID);
            }
        }
    }

    sealed class StandInOperationStatus : IITOperationStatus
    {
        readonly List<StandInTrack> added;

        public StandInOperationStatus(List<StandInTrack> added) { this.added = added; }

        public bool InProgress => false;

        public IITTrackCollection Tracks => new StandInTrackCollection(added);
    }

    /// <summary>The library source: the library playlist first, then the user playlists.</summary>
    sealed class StandInLibrary : StandInObject, IITSource, IITPlaylistCollection
    {
        readonly List<StandInPlaylist> playlists = new List<StandInPlaylist>();

        public StandInLibrary(string libraryFile)
        {
            Main = new StandInLibraryPlaylist();
            Main.LoadLibraryFile(libraryFile);
            playlists.Add(Main);
        }

        public StandInLibraryPlaylist Main { get; }

        public IITPlaylistCollection Playlists => this;

        public IITPlaylist this[string Name]
        {
            get { lock (playlists) return playlists.FirstOrDefault(p => p.Name == Name); }
        }

        public StandInPlaylist AddPlaylist(string name)
        {
            lock (playlists)
            {
                var playlist = new StandInPlaylist(name, 1, playlists.Count + 1);
                playlists.Add(playlist);
                return playlist;
            }
        }

        public IEnumerator GetEnumerator()
        {
            lock (playlists)
                return playlists.ToList().GetEnumerator();
        }
    }
}
