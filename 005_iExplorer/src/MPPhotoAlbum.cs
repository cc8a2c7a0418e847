/*
 * Holds one photo album read from the Photos database: its row identifiers, display title, album
 * type and the photos the parser appends. Albums sort by title.
 */
using System.Collections.Generic;

namespace iExplorer
{
	/// <summary>
	/// Used for iOS photo databases
	/// </summary>
	public class MPPhotoAlbum : System.IComparable<MPPhotoAlbum>
	{
		public IEDeviceDatabaseManager parentDDM;
		public long albumID;
		public string title;
		public int zEnt, zKind;
		public int zKeyAsset;
		public MPPhotoAlbumType albumType;
		/// <summary>
		/// Starts empty so the parser can append photos without a null check.
		/// </summary>
		public List<MPPhotoImageInfo> photoList = new List<MPPhotoImageInfo>();

		public MPPhotoAlbum(IEDeviceDatabaseManager parentDDM)
		{
			this.parentDDM = parentDDM;
			this.albumType = MPPhotoAlbumType.Unknown;
		}

		#region Methods

		public List<MPPhotoImageInfo> GetPhotoAlbumPhotos()
		{
			return photoList;
		}

		#endregion

		#region IComparable<MPPhotoAlbum>

		public int CompareTo(MPPhotoAlbum other)
		{
			return this.title.CompareTo(other.title);
		}

		#endregion
	}
}
