/*
 * Holds a device's media tracks, playlists and artwork, and puts them in display order.
 * SortMediaTracks orders tracks by a chain of keys. SortMediaPlaylists moves smart playlists and
 * then none-type playlists to the end, sorting each group. EstablishTrackToPlaylistDependencies
 * rebuilds, for each given track, the list of given playlists that contain it. All three change
 * the shared lists in place, so anyone holding MediaTracks, AllMediaTracks or MediaPlaylists sees
 * the new order.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace iExplorer
{
  public sealed class IEDeviceMediaCollection
  {
    public bool matchedDeviceMediaCollectionWithiTunesLibrary = false;
    public List<MPMediaTrack> MediaTracks { get; set; } = new List<MPMediaTrack>();
    /// <summary>
    /// Returns the same list object as MediaTracks, not a copy, so sorting or editing either one
    /// affects both.
    /// </summary>
    public List<MPMediaTrack> AllMediaTracks => MediaTracks;
    public List<MPMediaPlaylist> MediaPlaylists { get; set; } = new List<MPMediaPlaylist>();
    public Dictionary<Int64, MPMediaArtworkInfo> MediaArtwork { get; set; } = new Dictionary<Int64, MPMediaArtworkInfo>();

    public void SortMediaTracks()
    {
      // Keys in order are iCloud flag, track type, artist, album, then track number. List.Sort is
      // unstable, so tracks equal on all five keys may swap places. Culture string comparison puts
      // a null artist or album before any text.
      this.MediaTracks.Sort(delegate (MPMediaTrack t1, MPMediaTrack t2)
      {
        int iCloudComparison = t1.DeviceFileIsInICloud.CompareTo(t2.DeviceFileIsInICloud);
        if (iCloudComparison != 0)
          return iCloudComparison;
        int typeComparison = t1.TrackType.CompareTo(t2.TrackType);
        if (typeComparison != 0)
          return typeComparison;
        int artistComparison = string.Compare(t1.artist, t2.artist, StringComparison.CurrentCulture);
        if (artistComparison != 0)
          return artistComparison;
        int albumComparison = string.Compare(t1.album, t2.album, StringComparison.CurrentCulture);
        if (albumComparison != 0)
          return albumComparison;
        return t1.trackNumberInAlbum.CompareTo(t2.trackNumberInAlbum);
      });
    }

    public void SortMediaPlaylists()
    {
      List<MPMediaPlaylist> smartPlaylists = new List<MPMediaPlaylist>();
      List<MPMediaPlaylist> noneTypePlaylists = new List<MPMediaPlaylist>();
      foreach (MPMediaPlaylist mediaPlaylist in this.MediaPlaylists)
      {
        if (mediaPlaylist.categoryPlaylistType == MPMediaPlaylistType.Smart)
          smartPlaylists.Add(mediaPlaylist);
        else if (mediaPlaylist.categoryPlaylistType == MPMediaPlaylistType.None)
          noneTypePlaylists.Add(mediaPlaylist);
      }
      // Playlists of any other type stay at the front in their original order. Removal walks the
      // separate group lists because removing inside the first foreach would throw.
      foreach (MPMediaPlaylist mpMediaPlaylist in smartPlaylists)
      {
        if (this.MediaPlaylists.Contains(mpMediaPlaylist))
          this.MediaPlaylists.Remove(mpMediaPlaylist);
      }
      foreach (MPMediaPlaylist mpMediaPlaylist in noneTypePlaylists)
      {
        if (this.MediaPlaylists.Contains(mpMediaPlaylist))
          this.MediaPlaylists.Remove(mpMediaPlaylist);
      }
      smartPlaylists.Sort();
      noneTypePlaylists.Sort();
      this.MediaPlaylists.AddRange(smartPlaylists);
      this.MediaPlaylists.AddRange(noneTypePlaylists);
    }

    public void EstablishTrackToPlaylistDependencies(List<MPMediaTrack> trackSubset, List<MPMediaPlaylist> playlistSubset)
    {
      foreach (MPMediaTrack mpMediaTrack in trackSubset)
      {
        if (mpMediaTrack.playlistsContainingThisTrack != null)
          mpMediaTrack.playlistsContainingThisTrack.Clear();
        // Clear empties the previous list object for anyone else still holding it, and then a
        // fresh list is assigned. The nested scan costs tracks × playlists × the length of each
        // playlist's track list.
        mpMediaTrack.playlistsContainingThisTrack = new List<MPMediaPlaylist>();
        foreach (MPMediaPlaylist mediaPlaylist in playlistSubset)
        {
          if (mediaPlaylist.GetPlaylistTracks().Contains(mpMediaTrack))
            mpMediaTrack.playlistsContainingThisTrack.Add(mediaPlaylist);
        }
      }
    }

  }
}
