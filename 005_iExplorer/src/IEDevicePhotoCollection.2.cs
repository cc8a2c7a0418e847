/*
 * Holds a device's photo images and albums, exposed through plain get/set properties.
 * SortPhotoAlbums reorders the album list in place: normal albums come first, then event albums,
 * then face albums. Each of those groups is put in the album type's default sort order.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace iExplorer
{
    internal sealed class IEDevicePhotoCollection
    {
        private List<MPPhotoImageInfo> _allPhotoImageInfos;
        private List<MPPhotoAlbum> _allPhotoAlbums;

        internal List<MPPhotoImageInfo> AllPhotoImageInfos
        {
            get { return _allPhotoImageInfos; }
            set { _allPhotoImageInfos = value; }
        }

        internal List<MPPhotoAlbum> AllPhotoAlbums
        {
            get { return _allPhotoAlbums; }
            set { _allPhotoAlbums = value; }
        }

        /// <summary>
        /// Albums whose type is none of the three are kept and end up ahead of the sorted groups,
        /// in their original relative order. Example: [Face F, Normal B, Other, Event E, Normal A]
        /// becomes [Other, Normal A, Normal B, Event E, Face F].
        /// </summary>
        internal void SortPhotoAlbums()
        {
            List<MPPhotoAlbum> faceAlbums = new List<MPPhotoAlbum>();
            List<MPPhotoAlbum> eventAlbums = new List<MPPhotoAlbum>();
            List<MPPhotoAlbum> normalAlbums = new List<MPPhotoAlbum>();

            foreach(MPPhotoAlbum comparisonAlbum in _allPhotoAlbums)
            {
                if(comparisonAlbum.albumType == MPPhotoAlbumType.Normal)
                {
                    normalAlbums.Add(comparisonAlbum);
                }
                else if(comparisonAlbum.albumType == MPPhotoAlbumType.Event)
                {
                    eventAlbums.Add(comparisonAlbum);
                }
                else if(comparisonAlbum.albumType == MPPhotoAlbumType.Face)
                {
                    faceAlbums.Add(comparisonAlbum);
                }
            }

            // Each Remove drops the first equal element, so after these loops only albums of other
            // types remain before the groups are appended.
            foreach(MPPhotoAlbum nAlbum in normalAlbums)
            {
                if(_allPhotoAlbums.Contains(nAlbum))
                {
                    _allPhotoAlbums.Remove(nAlbum);
                }
            }
            foreach(MPPhotoAlbum eAlbum in eventAlbums)
            {
                if(_allPhotoAlbums.Contains(eAlbum))
                {
                    _allPhotoAlbums.Remove(eAlbum);
                }
            }
            foreach(MPPhotoAlbum fAlbum in faceAlbums)
            {
                if(_allPhotoAlbums.Contains(fAlbum))
                {
                    _allPhotoAlbums.Remove(fAlbum);
                }
            }
            //normal albums come first, then event albums, then face albums
            normalAlbums.Sort();
            eventAlbums.Sort();
            faceAlbums.Sort();
            _allPhotoAlbums.AddRange(normalAlbums);
            _allPhotoAlbums.AddRange(eventAlbums);
            _allPhotoAlbums.AddRange(faceAlbums);
        }
    }
}
