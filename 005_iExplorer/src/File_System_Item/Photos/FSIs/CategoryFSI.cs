/*
 * Represents one of four photo categories as a browsable node under a photos root, whose children
 * are built from the photos SQLite database. The category value sets the display name, the empty
 * or error message text and the navbar icon, and a property-change notice goes out for each of
 * them when it changes. On refresh, the node waits for the reader's cache task, opens a connection
 * and runs category-specific queries that turn rows into AlbumFSI children.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Drawing;
using System.Linq;
using iExplorer.Properties;
using iExplorer.Utilities;
using Humanizer;
using Humanizer.Bytes;

#nullable enable

namespace iExplorer.File_System_Item.Photos.FSIs
{
	public class CategoryFSI : FileSystemItem
	{
		public static List<PhotosCategoryType> PhotosCategoryTypes
		{
			// Enum.GetValues yields the values sorted by their underlying number, so the list
			// comes back as Moments, People, Albums, Items_by_Type.
			get { return Enum.GetValues(typeof(PhotosCategoryType)).Cast<PhotosCategoryType>().ToList(); }
		}

		/// <summary>
		/// The humanized enum name becomes DisplayName, which MountedRelativePath also returns.
		/// </summary>
		public CategoryFSI(IEFSIPhotosRoot parent, PhotosCategoryType type) : base(
			parent, FSItemType.PhotoCategory,
			null,
			type.ToString().Humanize(),
			true)
		{
			CategoryType = type;
		}

		#region Private Fields

		private PhotosCategoryType _categoryType;

		#endregion

		public PhotosCategoryType CategoryType
		{
			get => _categoryType;
			private set
			{
				// The field starts at Moments (0), so constructing with Moments raises no
				// notifications; the other values raise all four.
				if (_categoryType == value) return;
				_categoryType = value;
				// ItemsName, LoadErrorDisplayContent and NavbarIcon are all computed from
				// CategoryType, so bindings to them must be told to re-read.
				OnPropertyChanged(nameof(ItemsName));
				OnPropertyChanged(nameof(LoadErrorDisplayContent));
				OnPropertyChanged(nameof(NavbarIcon));
				OnPropertyChanged(nameof(CategoryType));
			}
		}

		/// <summary>
		/// The constructor requires an IEFSIPhotosRoot parent, so this cast matches the node's
		/// parent and DBReader can rely on it.
		/// </summary>
		public IEFSIPhotosRoot PhotosRoot => ParentNode as IEFSIPhotosRoot;

		public PhotoDbReader DBReader => PhotosRoot.DbReader;

		public override string MountedRelativePath => this.DisplayName;

		public override bool IsMountable => true;

		public string ItemsName => CategoryType.Humanize(LetterCasing.LowerCase);

		public override ErrorDisplayContent LoadErrorDisplayContent
		{
			get
			{
				// The fallback message depends on loading status: for People, an Error status
				// gives "The people database failed to load.", and any other status gives "The
				// people database is empty."
				return new ErrorDisplayContent()
				{
					Title = $"No {ItemsName} found",
					FallbackMessage = ChildrenLoadingStatus == IEFSIChildrenLoadingStatus.Error
						? $"The {ItemsName} database failed to load."
						: $"The {ItemsName} database is empty."
				};
			}
		}

		#region Refresh Children

		internal override List<FileSystemItem>? _RefreshChildren()
		{
			// Blocks until the database cache task finishes, so every query below runs only after
			// that wait.
			DBReader.CacheDatabaseTask.StartAndWait();
			// The final ToList runs inside this using block, so every child is built before the
			// connection is disposed.
			using (var conn = new SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBReader.DBPath)))
			{
				conn.Open();

				IEnumerable<AlbumFSI>? albums = null;

				var type = CategoryType;
				switch (type)
				{
					case PhotosCategoryType.Moments:
					{
						albums = conn
							.ReadTableToList<PhotosTables.MomentList>(null, "ZGRANULARITYLEVEL = 20", orderByQuery: "ZREPRESENTATIVEDATE", orderByAscendingQuery: true)
							.Select(x => new AlbumFSI(this, x));
						break;
					}
					case PhotosCategoryType.People:
					{
						// Persons need at least 10 faces; the same filter is reused on the join so
						// both queries select the same people.
						var WHERE = $"ZFACECOUNT >= 10";
						var FROM = "SELECT df.* FROM ZDETECTEDFACE df INNER JOIN ZPERSON p ON df.Z_PK = p.ZKEYFACE WHERE p." + WHERE;
						// Key faces are indexed by owning person; ToDictionary throws if two rows
						// share a ZPERSON.
						var facesById = conn.ReadTableToList<PhotosTables.DetectedFace>(null, null, FROM).ToDictionary(f => f.ZPERSON, f => f);
						// People are listed by face count, largest first, each paired with its key
						// face looked up by primary key.
						albums = conn
							.ReadTableToList<PhotosTables.Person>(null, WHERE, orderByAscendingQuery: false, orderByQuery: "ZFACECOUNT")
							.Select(x => new AlbumFSI(this, x, facesById.ValueOrDefault(x.Z_PK)));
						break;
					}

					case PhotosCategoryType.Albums:
					{
						// Albums with a nonzero cached count are sorted by DateModified, with
						// undated ones treated as DateTime.MinValue so they come first; if any
						// exist they are returned without the later queries.
						var micsAlbums = conn.ReadTableToList<PhotosTables.GenericAlbum>(null, "ZKIND IN (1505, 2) AND ZCACHEDCOUNT > 0")
							.Select(x => new AlbumFSI(this, x)).Cast<FileSystemItem>().OrderBy(x => x.DateModified ?? DateTime.MinValue).ToList();
						if (micsAlbums.Any()) return micsAlbums;

						var genericQueryString = QueryStringForGenericAlbums(conn);
						// When no lookup table matches, the category gets no children, even though
						// the title-ordered query below never uses that string.
						if (genericQueryString == null) return null;

						albums = conn.ReadTableToList<PhotosTables.GenericAlbum>(null, "ZKIND IN (2, 1505)", orderByQuery: "ZTITLE", orderByAscendingQuery: true)
							.Select(x => new AlbumFSI(this, x));

						if (albums == null || albums.Count() <= 0)
						{
							// The join query is only a fallback for when the same kinds without
							// the count filter return nothing.
							albums = conn.ReadTableToList<PhotosTables.GenericAlbum>(null, null, genericQueryString)
								.Select(x => new AlbumFSI(this, x));
						}
						break;
					}
					case PhotosCategoryType.Items_by_Type:
					{
						List<AlbumFSI> list = new List<AlbumFSI>();
						// A Favorites entry is added only when the asset table has a ZFAVORITE
						// column.
						if (conn.TableContainsColumm(DBReader.AssetTableName, "ZFAVORITE"))
						{
							list.Add(new AlbumFSI(this, AlbumFSI.AlbumAssetKind.Favorites));
						}

						list.AddRange(FetchAssetKindSubtypes(conn));
						// Before Reversed is applied, Favorites comes first, followed by the kind
						// groups in ascending order.
						albums = list.Reversed();
						break;
					}
					default:
						// All four enum values are handled above, so only an undeclared numeric
						// value ends here, with no children.
						return null;
				}

				return albums?.Cast<FileSystemItem>().ToList();
			}
		}

		public string QueryStringForGenericAlbums(SQLiteConnection conn)
		{
			var columns = PhotoDbReader.AssetXAlbumLookup.Select(r => new
			{
				Table = r[0],
				AlbumID = r[1],
				AssetID = r[2]
			});
			// The first lookup row whose table and both columns exist wins, so row order in
			// AssetXAlbumLookup sets priority.
			var result = columns.Where(a =>
					SQLiteHelper.TableExists(a.Table, conn) && SQLiteHelper.ColumnExists(a.Table, a.AlbumID, conn) && SQLiteHelper.ColumnExists(a.Table, a.AssetID, conn))
				.FirstOrDefault();
			if (result == null) return null;

			// The join repeats an album for each linked asset; GROUP BY Z_PK collapses these to
			// one row per titled album.
			var queryString = "SELECT a.* FROM ZGENERICALBUM a" +
			                  " INNER JOIN " + result.Table + " axa on a.Z_PK = axa." + result.AlbumID +
			                  " WHERE a.ZTITLE IS NOT NULL GROUP BY Z_PK";
			return queryString;
		}

		public List<AlbumFSI> FetchLegacyAssetKinds(SQLiteConnection conn)
		{
			var list = new List<AlbumFSI>();
			// Without ZKINDSUBTYPE, groups are by kind only, and every entry gets subtype 0.
			using (var command = new SQLiteCommand("SELECT COUNT(Z_PK), ZKIND FROM " + DBReader.AssetTableName +
			                                       " GROUP BY ZKIND ORDER BY ZKIND", conn))
			using (SQLiteDataReader sqLiteDataReader = command.ExecuteReader())
			{
				_ = sqLiteDataReader.GetValues().AllKeys;
				while (sqLiteDataReader.Read())
				{
					var item = new AlbumFSI(this, AlbumFSI.AlbumAssetKind.Kind_Subtype)
					{
						AssetKindItemCount = (int)(long)sqLiteDataReader[0],
						AssetKindValue = (int)(long)sqLiteDataReader[1],
						AssetKindSubtypeValue = 0, 
					};
					list.Add(item);
				}
			}

			return list;
		}

		public List<AlbumFSI> FetchAssetKindSubtypes(SQLiteConnection conn)
		{
			// The presence of ZKINDSUBTYPE decides the grouping: rows (12, 0, 0) and (3, 0, 2)
			// become two entries, with counts 12 and 3 under kind 0.
			if (!SQLiteHelper.ColumnExists(DBReader.AssetTableName, "ZKINDSUBTYPE", conn))
			{
				return FetchLegacyAssetKinds(conn);
			}
			var list = new List<AlbumFSI>();
			using (var command = new SQLiteCommand("SELECT COUNT(Z_PK), ZKIND, ZKINDSUBTYPE FROM " + DBReader.AssetTableName +
			                                       " GROUP BY ZKIND, ZKINDSUBTYPE ORDER BY ZKIND, ZKINDSUBTYPE", conn))
			using (SQLiteDataReader sqLiteDataReader = command.ExecuteReader())
			{
				_ = sqLiteDataReader.GetValues().AllKeys;
				while (sqLiteDataReader.Read())
				{
					var item = new AlbumFSI(this, AlbumFSI.AlbumAssetKind.Kind_Subtype)
					{
						AssetKindItemCount = (int)(long)sqLiteDataReader[0],
						AssetKindValue = (int)(long)sqLiteDataReader[1],
						AssetKindSubtypeValue = (int)(long)sqLiteDataReader[2],
					};
					list.Add(item);
				}
			}

			return list;
		}

		/// <summary>
		/// Children keep the order they were loaded in, as set by each category's query.
		/// </summary>
		public override IEnumerable<FileSystemItem> ChildrenDefaultOrdered => Children;

		#endregion

		#region Meta

		public override ByteSize? AggregateFileSize => null;
		public override bool IsReadOnly => true;

		#endregion

		#region Actions

		public override bool HandlesContextMenu_ExportToDestination => true;

		public override void Action_ExportToDestination(string targetPath)
		{
			base.Action_ExportToDestination(targetPath);
		}

		#endregion

		#region Icon

		public override IEControlViewType ControlViewType => IEControlViewType.Explorer;
		public override IECenterAreaViewMode CenterAreaViewMode => IECenterAreaViewMode.Explorer;
		public override Bitmap SpecialIcon => Resources.Photos256;
		public override IESpecialIconStatus SpecialIconStatus => IESpecialIconStatus.Loaded;

		public override NavbarIconType NavbarIcon
		{
			get
			{
				// The default branch is reached only by a value outside the four declared
				// categories.
				switch (CategoryType)
				{
					case PhotosCategoryType.Albums:
						return NavbarIconType.Camera;
					case PhotosCategoryType.Items_by_Type:
						return NavbarIconType.GenericPhotoAlbum;
					case PhotosCategoryType.Moments:
						return NavbarIconType.EventPhotoAlbum;
					case PhotosCategoryType.People:
						return NavbarIconType.FacePhotoAlbum;
					default:
						return NavbarIconType.PhotosRoot;
				}
			}
		}

		#endregion

        public enum PhotosCategoryType
        {
            Moments,
            People,
            Albums, 
            Items_by_Type
        }
	}
}
