/*
 * Holds one photo album's ID, title, kind fields and photo list, along with a reference to its
 * parent database manager. An album counts as valid when at least one of its photos has a
 * file-system reference, so an empty album is not valid. Albums sort by title using a
 * culture-sensitive string comparison.
 */
using System;
using System.Collections.Generic;

namespace iExplorer
{
    class MPPhotoAlbum : IComparable<MPPhotoAlbum>
    {
        internal IEDeviceDatabaseManager parentDDM;

        internal long albumID;
        internal string title;
        internal int zEnt;
        internal int zKind;
        internal int zKeyAsset;

        internal MPPhotoAlbumType albumType;
        
        internal List<MPPhotoImageInfo> photoList = new List<MPPhotoImageInfo>();

        internal MPPhotoAlbum(IEDeviceDatabaseManager parentDDM)
        {
            this.parentDDM = parentDDM;
            // Starts as Unknown until the code that fills the album sets a real type.
            this.albumType = MPPhotoAlbumType.Unknown;
        }

        internal bool IsValidAlbum
        {
            get {
                foreach (MPPhotoImageInfo photo in this.photoList) {
                    if (photo.FSIRef != null)
                        return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Returns the album's own list rather than a copy, so changes made by a caller also change
        /// the album.
        /// </summary>
        internal List<MPPhotoImageInfo> GetPhotoAlbumPhotos()
        {
            return this.photoList;
        }

        public int CompareTo(MPPhotoAlbum other)
        {
            return this.title.CompareTo(other.title);
        }
    }
}
