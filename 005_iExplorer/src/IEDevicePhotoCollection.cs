/*
 * Holds a device's photo image infos and photo albums, and reorders the albums by type.
 * SortPhotoAlbums pulls out regular, event and face albums, sorts each group with the album type's
 * default comparison, and appends the groups in that order. Albums of any other type stay at the
 * front in their original order.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace iExplorer
{
  public sealed class IEDevicePhotoCollection
  {
    /// <summary>
    /// Both lists start null and are set only through the properties, so AllPhotoAlbums must be
    /// assigned before SortPhotoAlbums runs or it throws NullReferenceException.
    /// </summary>
    private List<MPPhotoImageInfo> _allPhotoImageInfos;
    private List<MPPhotoAlbum> _allPhotoAlbums;

    public List<MPPhotoImageInfo> AllPhotoImageInfos
    {
      get
      {
        return this._allPhotoImageInfos;
      }
      set
      {
        this._allPhotoImageInfos = value;
      }
    }

    public List<MPPhotoAlbum> AllPhotoAlbums
    {
      get
      {
        return this._allPhotoAlbums;
      }
      set
      {
        this._allPhotoAlbums = value;
      }
    }

    public void SortPhotoAlbums()
    {
      List<MPPhotoAlbum> regularAlbums = new List<MPPhotoAlbum>();
      List<MPPhotoAlbum> eventAlbums = new List<MPPhotoAlbum>();
      List<MPPhotoAlbum> faceAlbums = new List<MPPhotoAlbum>();
      foreach (MPPhotoAlbum allPhotoAlbum in this._allPhotoAlbums)
      {
        if (allPhotoAlbum.albumType == MPPhotoAlbumType.Regular)
          regularAlbums.Add(allPhotoAlbum);
        else if (allPhotoAlbum.albumType == MPPhotoAlbumType.Event)
          eventAlbums.Add(allPhotoAlbum);
        else if (allPhotoAlbum.albumType == MPPhotoAlbumType.Face)
          faceAlbums.Add(allPhotoAlbum);
      }
      // Removal happens after the grouping loop because changing the list inside its own foreach
      // would throw. A duplicated album is grouped twice and removed twice, so duplicates survive
      // the sort.
      foreach (MPPhotoAlbum mpPhotoAlbum in regularAlbums)
      {
        if (this._allPhotoAlbums.Contains(mpPhotoAlbum))
          this._allPhotoAlbums.Remove(mpPhotoAlbum);
      }
      foreach (MPPhotoAlbum mpPhotoAlbum in eventAlbums)
      {
        if (this._allPhotoAlbums.Contains(mpPhotoAlbum))
          this._allPhotoAlbums.Remove(mpPhotoAlbum);
      }
      foreach (MPPhotoAlbum mpPhotoAlbum in faceAlbums)
      {
        if (this._allPhotoAlbums.Contains(mpPhotoAlbum))
          this._allPhotoAlbums.Remove(mpPhotoAlbum);
      }
      regularAlbums.Sort();
      eventAlbums.Sort();
      faceAlbums.Sort();
      this._allPhotoAlbums.AddRange(regularAlbums);
      this._allPhotoAlbums.AddRange(eventAlbums);
      this._allPhotoAlbums.AddRange(faceAlbums);
    }
  }
}
