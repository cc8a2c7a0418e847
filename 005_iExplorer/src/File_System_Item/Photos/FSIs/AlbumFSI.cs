/*
 * Presents one photo-library grouping (a user album, a year or larger moment list, a single
 * moment, a person, or an asset-kind filter) as a read-only folder node. The constructor used
 * fixes AlbumType, and every later switch reads it to pick the source record, name, date, icon and
 * child query. _RefreshChildren opens a read-only pooled SQLite connection to the database of the
 * nearest CategoryFSI ancestor and builds AlbumFSI children for moment lists or AssetFSI children
 * otherwise, newest first. Thumbnails come from the first child asset, or for person albums from a
 * face crop of the key-face asset.
 */
using static iExplorer.File_System_Item.Photos.PhotosTables;
using Humanizer;
using Humanizer.Bytes;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using iExplorer.Properties;
using System.Windows;
using iExplorer.Utilities;

namespace iExplorer.File_System_Item.Photos.FSIs {
    public class AlbumFSI
        : FileSystemItem
        {
        #region Public enums
        /// <summary>
        /// Each constructor sets exactly one of these six values, and only the matching source
        /// property (Album, MomentListObj, MomentObj, PersonObj or AssetKind) is assigned; the
        /// others stay at their defaults.
        /// </summary>
        public enum PhotoAlbumType { YearMomentList, MegaMomentList, Moment, Person, Album, AssetKind }
        public enum AlbumAssetKind { All, Favorites, Kind_Subtype, None }
        public enum AlbumAssetKindSubtypes { Photos, Panoramas, Live_Photos, Screenshots, Videos, Slo_mo, Time_lapse, Unknown }
        #endregion Public enums

        /// <summary>
        /// Backing fields for the asset-kind numbers; all start at 0, which AlbumAssetKindSubtype
        /// reads as Photos until a caller sets other values.
        /// </summary>
        private int _AssetKindSubtypeValue;
        private int _AssetKindValue;
        private int _AssetKindItemCount;

        #region Source Album Data
        /// <summary>
        /// Non-null only for albums built with the GenericAlbum constructor; DisplayName and
        /// DateModified dereference it only in the Album case.
        /// </summary>
        public GenericAlbum Album { get; }
        public AlbumFSI(CategoryFSI parent, GenericAlbum album) : base(parent: parent, itemType: FSItemType.PhotoAlbum, formatGroup: "Album", addChildrenFromCtor: true) {
            AlbumType = PhotoAlbumType.Album;
            this.Album = album;
        }
        public MomentList MomentListObj { get; }
        public AlbumFSI(AlbumFSI album, MomentList momentList) : base(parent: album, itemType: FSItemType.PhotoAlbum, formatGroup: "MomentList", addChildrenFromCtor: true) {
            AlbumType = PhotoAlbumType.MegaMomentList;
            this.MomentListObj = momentList;
        }
        public AlbumFSI(CategoryFSI parent, MomentList momentList) : base(parent: parent, itemType: FSItemType.PhotoAlbum, formatGroup: "MomentList", addChildrenFromCtor: true) {
            AlbumType = PhotoAlbumType.YearMomentList;
            this.MomentListObj = momentList;
        }
        public Moment MomentObj { get; }
        public AlbumFSI(AlbumFSI album, Moment moment) : base(parent: album, itemType: FSItemType.PhotoAlbum, formatGroup: "Moment", addChildrenFromCtor: true) {
            AlbumType = PhotoAlbumType.Moment;
            this.MomentObj = moment;
        }
        public Person PersonObj { get; }
        /// <summary>
        /// keyFace is kept only for the thumbnail: CreateThumbnail finds the child asset it points
        /// to and crops FaceCropRect from it.
        /// </summary>
        public AlbumFSI(CategoryFSI parent, Person person, DetectedFace keyFace) : base(parent: parent, itemType: FSItemType.PhotoAlbum, formatGroup: "Person", addChildrenFromCtor: true) {
            AlbumType = PhotoAlbumType.Person;
            this.PersonObj = person;
            this.KeyFace = keyFace;
        }
        public PhotoAlbumType AlbumType { get; }
        public DetectedFace KeyFace { get; }
        /// <summary>
        /// Album dates fall back in order: end date, then last interesting cloud change, then last
        /// cloud contribution (possibly null). Person and AssetKind albums report no date.
        /// </summary>
        public override DateTime? DateModified {
            get {
                switch(AlbumType) {
                    case PhotoAlbumType.YearMomentList:
                    case PhotoAlbumType.MegaMomentList:
                        return this.MomentListObj.ZENDDATE;
                    case PhotoAlbumType.Moment:
                        return this.MomentObj.Date;
                    case PhotoAlbumType.Album:
                        if(Album.ZENDDATE.HasValue) return Album.ZENDDATE;
                        if(Album.ZCLOUDLASTINTERESTINGCHANGEDATE.HasValue) return Album.ZCLOUDLASTINTERESTINGCHANGEDATE;
                        return Album.ZCLOUDLASTCONTRIBUTIONDATE;
                    case PhotoAlbumType.Person:
                        return null;
                }
                return null;
            }
        }
        public AlbumAssetKind AssetKind { get; }
        /// <summary>
        /// The formatting group is the humanized enum name, so each asset-kind filter gets its own
        /// group.
        /// </summary>
        public AlbumFSI(CategoryFSI parent, AlbumAssetKind assetKind) : base(parent: parent, itemType: FSItemType.PhotoAlbum, formatGroup: assetKind.ToString().Humanize(), addChildrenFromCtor: true) {
            AlbumType = PhotoAlbumType.AssetKind;
            this.AssetKind = assetKind;
        }
        /// <summary>
        /// Equal values return early; otherwise every computed property that reads this number is
        /// re-announced so bound views re-read the name and icon.
        /// </summary>
        public int AssetKindSubtypeValue {
            get => this._AssetKindSubtypeValue;
            set {
                if(this._AssetKindSubtypeValue == value) return;
                this._AssetKindSubtypeValue = value;
                OnPropertyChanged(nameof(AlbumAssetKindSubtype));
                OnPropertyChanged(nameof(DisplayNameAssetKind));
                OnPropertyChanged(nameof(DisplayName));
                OnPropertyChanged(nameof(NavbarIcon));
                OnPropertyChanged(nameof(AssetKindSubtypeValue));
            }
        }
        public int AssetKindValue {
            get => this._AssetKindValue;
            set {
                if(this._AssetKindValue == value) return;
                this._AssetKindValue = value;
                OnPropertyChanged(nameof(AssetKindValueString));
                OnPropertyChanged(nameof(DisplayNameAssetKind));
                OnPropertyChanged(nameof(DisplayName));
                OnPropertyChanged(nameof(AlbumAssetKindSubtype));
                OnPropertyChanged(nameof(NavbarIcon));
                OnPropertyChanged(nameof(AssetKindValue));
            }
        }
        /// <summary>
        /// Only the name depends on the count: a positive count adds the "(n items)" suffix.
        /// </summary>
        public int AssetKindItemCount {
            get => this._AssetKindItemCount;
            set {
                if(this._AssetKindItemCount == value) return;
                this._AssetKindItemCount = value;
                OnPropertyChanged(nameof(DisplayNameAssetKind));
                OnPropertyChanged(nameof(DisplayName));
                OnPropertyChanged(nameof(AssetKindItemCount));
            }
        }
        /// <summary>
        /// The final fallback is returned only for an AlbumType outside the six handled cases.
        /// </summary>
        public override string DisplayName {
            get {
                switch(AlbumType) {
                    case PhotoAlbumType.YearMomentList:
                    case PhotoAlbumType.MegaMomentList:
                        return this.MomentListObj.DisplayName;
                    case PhotoAlbumType.Moment:
                        return this.MomentObj.DisplayName;
                    case PhotoAlbumType.Album:
                        return Album.ZTITLE;
                    case PhotoAlbumType.Person:
                        return this.PersonObj.DisplayName;
                    case PhotoAlbumType.AssetKind:
                        return DisplayNameAssetKind;
                }
                return "Album Name";
            }
        }
        private string AssetKindValueString {
            get {
                switch(AssetKindValue) {
                    case 0:
                        return "Image";
                    case 1:
                        return "Video";
                    default:
                        return "Unknown";
                }
            }
        }
        /// <summary>
        /// Maps the raw kind and subtype pair to a named subtype; pairs not listed fall through to
        /// Unknown. Example: kind 1, subtype 101 gives Slo_mo; kind 0, subtype 5 gives Unknown.
        /// </summary>
        private AlbumAssetKindSubtypes AlbumAssetKindSubtype {
            get {
                switch(AssetKindValue) {
                    case 0:
                        switch(AssetKindSubtypeValue) {
                            case 0:
                                return AlbumAssetKindSubtypes.Photos;
                            case 1:
                                return AlbumAssetKindSubtypes.Panoramas;
                            case 2:
                                return AlbumAssetKindSubtypes.Live_Photos;
                            case 10:
                                return AlbumAssetKindSubtypes.Screenshots;
                        }
                        break;
                    case 1:
                        switch(AssetKindSubtypeValue) {
                            case 0:
                                return AlbumAssetKindSubtypes.Videos;
                            case 100:
                                return AlbumAssetKindSubtypes.Unknown;
                            case 101:
                                return AlbumAssetKindSubtypes.Slo_mo;
                            case 102:
                                return AlbumAssetKindSubtypes.Time_lapse;
                        }
                        break;
                }
                return AlbumAssetKindSubtypes.Unknown;
            }
        }
        /// <summary>
        /// Builds the asset-kind label, then appends the count when above zero. Example:
        /// Kind_Subtype with kind 1, subtype 102 and count 3 humanizes Time_lapse, hyphenates it
        /// and yields "Time-lapse (3 items)". Kind 0, subtype 5 with count 0 yields "[Image Type
        /// 5]".
        /// </summary>
        private string DisplayNameAssetKind {
            get {
                string assetKindString = "";
                switch(AssetKind) {
                    case AlbumAssetKind.Kind_Subtype:
                        switch(AlbumAssetKindSubtype) {
                            case AlbumAssetKindSubtypes.Slo_mo:
                            case AlbumAssetKindSubtypes.Time_lapse:
                                assetKindString = AlbumAssetKindSubtype.ToString().Humanize().Replace(" ", "-");
                                break;
                            case AlbumAssetKindSubtypes.Unknown:
                                assetKindString = $"[{AssetKindValueString} Type {AssetKindSubtypeValue}]";
                                break;
                            default:
                                assetKindString = AlbumAssetKindSubtype.ToString().Humanize();
                                break;
                        }
                        break;
                    default:
                        assetKindString = AssetKind.ToString().Humanize();
                        break;
                }
                return AssetKindItemCount > 0
                    ? assetKindString + " (" + "item".ToQuantity(AssetKindItemCount) + ")"
                    : assetKindString;
            }
        }
        #endregion Source Album Data

        #region Parent-Chain
        /// <summary>
        /// Walks up through AlbumFSI parents until it reaches a CategoryFSI, so every ancestor
        /// between this node and a category must be an AlbumFSI or the cast result is null and the
        /// recursion fails.
        /// </summary>
        public CategoryFSI ParentCategoryFSI => this.ParentNode as CategoryFSI ?? (this.ParentNode as AlbumFSI).ParentCategoryFSI;
        #endregion Parent-Chain

        #region FileSystemItem
        /// <summary>
        /// All albums under one category share that category's reader and database path.
        /// </summary>
        public PhotoDbReader DBReader => this.ParentCategoryFSI.DBReader;
        /// <summary>
        /// The mounted path follows DisplayName, so for asset-kind albums it changes whenever the
        /// item count or kind values change.
        /// </summary>
        public override string MountedRelativePath => DisplayName;
        public override bool IsMountable => true;
        #endregion FileSystemItem

        #region Chilren
        internal override List<FileSystemItem> _RefreshChildren() {
            // The database cache must be ready before the read-only connection below opens DBPath.
            this.DBReader.CacheDatabaseTask.StartAndWait();

            // One connection per refresh, disposed when the method returns; the ToList calls at
            // the end run all child constructors before that happens.
            using(var conn = new System.Data.SQLite.SQLiteConnection(SQLiteHelper.GetPooledROConnString(DBReader.DBPath))) {
                conn.Open();
                // Called on the open connection before any of the asset queries below.
                DBReader.PrepareForAssets(conn);

                IEnumerable<FileSystemItem> items = null;
                switch(this.AlbumType) {
                    case PhotoAlbumType.YearMomentList:
                        // Moments whose ZYEARMOMENTLIST matches this list's key.
                        var momentList = SQLiteHelper.ReadTableToList<PhotosTables.Moment>(conn: conn, tableName: null, whereQuery: $"ZYEARMOMENTLIST = {MomentListObj.Z_PK}");
                        // Bumps each moment's increment until its label is unused, so no two
                        // children of one year share a label. The loop relies on MonthDayString
                        // changing as the increment rises.
                        var momentLabels = new HashSet<string>();
                        momentList.ForEach(x => {
                            while(momentLabels.Contains(x.MonthDayString))
                                x.MonthDayStringIncrement++;
                            momentLabels.Add(x.MonthDayString);
                        });
                        items = momentList.Select(x => new AlbumFSI(this, x));
                        break;
                    case PhotoAlbumType.MegaMomentList:
                        items = SQLiteHelper.ReadTableToList<PhotosTables.Moment>(conn: conn, tableName: null, whereQuery: $"ZMEGAMOMENTLIST = {MomentListObj.Z_PK}").Select(x => new AlbumFSI(this, x));
                        break;
                    case PhotoAlbumType.Moment:
                        // Cloud data is looked up by master id; when the reader has no cloud map
                        // the child gets a null cloud asset.
                        items = SQLiteHelper.ReadTableToList<GenericAsset>(conn: conn, tableName: this.DBReader.AssetTableName, whereQuery: $"ZMOMENT = {this.MomentObj.Z_PK}")
                            .Select(x => new AssetFSI(  parent: this,
                                                        asset: x,
                                                        cloudAsset: this.DBReader.CloudAssetsByMasterId?.ValueOrDefault(x.CloudMasterId)
                                                        ));
                        break;
                    case PhotoAlbumType.Album:
                        // Returns null rather than an empty list when no asset-to-album join table
                        // exists in this database.
                        string assetQuery = QueryStringForGenericAlbumAssets(conn, this.Album);
                        if(assetQuery is null) return null;
                        items = SQLiteHelper.ReadTableToList<GenericAsset>(conn, this.DBReader.AssetTableName, null, assetQuery)
                            .Select(x => new AssetFSI(  parent: this,
                                                        asset: x,
                                                        cloudAsset: this.DBReader.CloudAssetsByMasterId?.ValueOrDefault(x.CloudMasterId)
                                                        ));
                        break;
                    case PhotoAlbumType.Person:
                        // Assets are matched through ZDETECTEDFACE rows whose ZPERSON is this
                        // person's key.
                        string personQuery = $"SELECT a.* FROM {DBReader.AssetTableName} a INNER JOIN ZDETECTEDFACE f on f.ZASSET = a.Z_PK " +
                                    $"WHERE f.ZPERSON = {PersonObj.Z_PK}";
                        items = SQLiteHelper.ReadTableToList<GenericAsset>(conn, this.DBReader.AssetTableName, null, personQuery)
                            .Select(x => new AssetFSI(  parent: this,
                                                        asset: x,
                                                        cloudAsset: this.DBReader.CloudAssetsByMasterId?.ValueOrDefault(x.CloudMasterId)
                                                        ));
                        break;
                    case PhotoAlbumType.AssetKind:
                        // The where clause comes from AssetKindSqlWhereQuery and is null for All
                        // and None.
                        items = SQLiteHelper.ReadTableToList<GenericAsset>(conn: conn, tableName: this.DBReader.AssetTableName,
                                whereQuery: AssetKindSqlWhereQuery(conn)
                            ).Select(x => new AssetFSI( parent: this,
                                                        asset: x,
                                                        cloudAsset: this.DBReader.CloudAssetsByMasterId?.ValueOrDefault(x.CloudMasterId)
                                                        ));
                        break;
                }
                // A null items (unmatched AlbumType) yields null children. Items without a date
                // sort as DateTime.MinValue, so they land last in the newest-first order.
                return items?.ToList()
                        .Cast<FileSystemItem>()
                        .OrderByDescending(x => x.DateModified ?? DateTime.MinValue)
                        .ToList();
            }
        }
        /// <summary>
        /// Kind_Subtype filters on ZKIND and, when the asset table has a ZKINDSUBTYPE column, on
        /// the subtype too; otherwise on kind alone. Example: kind 1, subtype 101 gives "ZKIND = 1
        /// AND ZKINDSUBTYPE = 101". Favorites filters on ZFAVORITE = 1; All and None give null.
        /// </summary>
        private string AssetKindSqlWhereQuery(System.Data.SQLite.SQLiteConnection conn) =>
            AssetKind == AlbumAssetKind.Kind_Subtype
                ? SQLiteHelper.ColumnExists(DBReader.AssetTableName, "ZKINDSUBTYPE", conn)
                    ? $"ZKIND = { AssetKindValue } AND ZKINDSUBTYPE = {AssetKindSubtypeValue}"
                    : $"ZKIND = {AssetKindValue}"
            : AssetKind == AlbumAssetKind.Favorites ? "ZFAVORITE = 1"
            : AssetKind == AlbumAssetKind.All ? null /* All assets */
            : null;
        /// <summary>
        /// Children are already sorted newest first by _RefreshChildren, so no further ordering is
        /// applied.
        /// </summary>
        public override IEnumerable<FileSystemItem> ChildrenDefaultOrdered => Children;

        /// <summary>
        /// DisplayImage depends on the first child, so it is re-announced whenever the children
        /// change.
        /// </summary>
        public override void OnChildrenChanged() {
            base.OnChildrenChanged();
            OnPropertyChanged(nameof(DisplayImage));
        }

        public override ByteSize? AggregateFileSize => null;
        #endregion Chilren

        #region IExplorableFolder
        public override bool IsReadOnly => true;

        public override IEControlViewType ControlViewType => IEControlViewType.Explorer;
        public override IECenterAreaViewMode CenterAreaViewMode => IECenterAreaViewMode.Explorer;
        #endregion IExplorableFolder

        #region IESpecialIcon
        /// <summary>
        /// A person album whose thumbnail status is still Unknown has no icon; every other case
        /// uses the shared photos bitmap.
        /// </summary>
        public override System.Drawing.Bitmap SpecialIcon => AlbumType == PhotoAlbumType.Person && SpecialIconStatus == IESpecialIconStatus.Unknown
            ? null
            : Resources.Photos256;
        
        /// <summary>
        /// Each AssetXAlbumLookup row names a table, its album column and its asset column. The
        /// first row whose table and both columns exist in this database supplies the join; with
        /// none, null is returned and the Album case of _RefreshChildren returns null.
        /// </summary>
        public string QueryStringForGenericAlbumAssets(System.Data.SQLite.SQLiteConnection conn, GenericAlbum album) {
            var join = PhotoDbReader.AssetXAlbumLookup.Select(r => new { Table = r[0], AlbumID = r[1], AssetID = r[2] })
            .Where(a => SQLiteHelper.TableExists(a.Table, conn) && SQLiteHelper.ColumnExists(a.Table, a.AlbumID, conn) && SQLiteHelper.ColumnExists(a.Table, a.AssetID, conn))
            .FirstOrDefault();
            return join == null ? null : $"SELECT a.* FROM {DBReader.AssetTableName} a INNER JOIN {join.Table} axa on a.Z_PK = axa.{join.AssetID} " +
                        $"WHERE axa.{join.AlbumID} = {album.Z_PK}";
        }

        /// <summary>
        /// Blocks until children are loaded (Start then Wait), then finds the child whose asset key
        /// equals the key face's ZASSET. The Cast assumes all children are AssetFSI, which holds
        /// for person albums.
        /// </summary>
        public AssetFSI KeyFaceAsset {
            get {
                if(KeyFace == null) return null;

                LoadChildrenTask?.Start();
                LoadChildrenTask?.Wait();
                var assetFSIs = Children;
                if(assetFSIs == null) return null;

                return assetFSIs.Cast<AssetFSI>()
                    .Where(a => a.Asset.Z_PK == KeyFace.ZASSET)
                    .FirstOrDefault();
            }
        }

        /// <summary>
        /// Starts loading without waiting, so this can be null while loading. It is also null for
        /// moment-list albums, whose children are AlbumFSI. Once loaded it is the newest asset.
        /// </summary>
        public AssetFSI FirstAsset {
            get {
                LoadChildrenTask?.Start();
                return Children?.FirstOrDefault() as AssetFSI;
            }
        }

        /// <summary>
        /// Set once a first asset has been subscribed to, so repeated DisplayImage reads add only
        /// one handler.
        /// </summary>
        private bool _isListeningToFSIRefs;
        private void ListenToFSIRefsToPropertyChanges(FileSystemItem firstAsset = null) {
            if(this._isListeningToFSIRefs) return;

            var firstAssetCpy = firstAsset ?? FirstAsset;
            if(firstAssetCpy != null) {
                this._isListeningToFSIRefs = true;
                firstAssetCpy.PropertyChanged += FirstAsset_PropertyChanged;
            }
        }
        /// <summary>
        /// Re-raises each first-asset change under the same property name, so views bound to this
        /// album's image re-read it when the asset's thumbnail arrives.
        /// </summary>
        private void FirstAsset_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e) {
            OnPropertyChanged(e.PropertyName);
        }

        /// <summary>
        /// Person albums keep the base image. For others, a first asset whose thumbnail is Unknown
        /// or Loading gets subscribed to and its DisplayImage is read. The album shows that asset's
        /// special image, else the base image.
        /// </summary>
        public override ImageSource DisplayImage {
            get {
                if(AlbumType == PhotoAlbumType.Person) return base.DisplayImage;

                var first = FirstAsset;

                if(first != null && first.SpecialIconStatus.In(IESpecialIconStatus.Unknown, IESpecialIconStatus.Loading)) {
                    this.ListenToFSIRefsToPropertyChanges(first);
                    var thumb = first.DisplayImage;
                }
                return first?.SpecialImage ?? base.DisplayImage;
            }
        }
        /// <summary>
        /// Same source rule as DisplayImage, without subscribing.
        /// </summary>
        public override System.Windows.Media.ImageSource SpecialImage => AlbumType == PhotoAlbumType.Person
                ? base.SpecialImage
                : FirstAsset?.SpecialImage ?? base.SpecialImage;

        /// <summary>
        /// Only person albums differ: they crop the key face out of its asset. A missing key face,
        /// asset, file reference or crop marks the thumbnail NotAvailable. Otherwise the image is
        /// stored and marked Loaded. KeyFaceAsset may block while children load.
        /// </summary>
        public override void CreateThumbnail() {
            if(AlbumType != PhotoAlbumType.Person) { base.CreateThumbnail(); return; }

            var image = this.KeyFaceAsset?.FSIRef?.CreateCroppedThumbnail(this.KeyFace.FaceCropRect);
            if(image == null) { SpecialIconStatus = IESpecialIconStatus.NotAvailable; return; }

            SpecialImage = image;
            SpecialIconStatus = IESpecialIconStatus.Loaded;
        }

        /// <summary>
        /// Prefers the thumbnail, then a bitmap converted from SpecialIcon, and is null when
        /// neither exists.
        /// </summary>
        public override object PreviewImage => SpecialImage ?? (SpecialIcon == null ? null : MPUtilities.CreateBitmapSourceFromGdiBitmap(SpecialIcon));
        #endregion IESpecialIcon

        #region IExportable
        public override bool HandlesContextMenu_ExportToDestination => true;
        #endregion IExportable

        #region INavigable
        /// <summary>
        /// MegaMomentList takes the generic icon at the end. AssetKind albums map by subtype, and
        /// Unknown falls to the second switch, where kind 1 gives a video icon. Favorites and All
        /// albums keep the default 0/0 values, which map to Photos and so PhotoStream.
        /// </summary>
        public override NavbarIconType NavbarIcon {
            get {
                switch(this.AlbumType) {
                    case PhotoAlbumType.Album:
                        return NavbarIconType.GenericPhotoAlbum;
                    case PhotoAlbumType.Moment:
                        return NavbarIconType.EventPhotoAlbum;
                    case PhotoAlbumType.YearMomentList:
                        return NavbarIconType.Calendar;
                    case PhotoAlbumType.Person:
                        return NavbarIconType.FacePhotoAlbum;
                    case PhotoAlbumType.AssetKind:
                        switch(AlbumAssetKindSubtype) {
                            case AlbumAssetKindSubtypes.Live_Photos:
                                return NavbarIconType.EventPhotoAlbum;
                            case AlbumAssetKindSubtypes.Panoramas:
                                return NavbarIconType.GenericPhotoAlbum;
                            case AlbumAssetKindSubtypes.Photos:
                                return NavbarIconType.PhotoStream;
                            case AlbumAssetKindSubtypes.Screenshots:
                                return NavbarIconType.GenericPhotoAlbum;
                            case AlbumAssetKindSubtypes.Slo_mo:
                                return NavbarIconType.RecordedVideos;
                            case AlbumAssetKindSubtypes.Time_lapse:
                                return NavbarIconType.RecordedVideos;
                            case AlbumAssetKindSubtypes.Videos:
                                return NavbarIconType.RecordedVideos;
                        }
                        switch(AssetKindValue) {
                            case 1: return NavbarIconType.RecordedVideos;
                        }
                        return NavbarIconType.GenericPhotoAlbum;
                }
                return NavbarIconType.GenericPhotoAlbum;
            }
        }
        #endregion INavigable


    }

}
