/*
 * Maps rows of the photo library's database tables onto typed C# objects, with one nested class
 * for each table. Each row class gives its table name and the columns it reads through static
 * members, and explicitly implements RawTable so code that holds only an instance can reach the
 * same values. The raw columns are nullable properties named after the columns. Derived members
 * build display strings, decode plist blobs through PlistCS into dictionaries, classify assets by
 * type identifier, and turn normalized face coordinates into a pixel rectangle.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace iExplorer.File_System_Item.Photos {
  /// <summary>
  /// Holds no state of its own and only groups the row classes; each nested class stands alone and
  /// none refers to another.
  /// </summary>
  public class PhotosTables {
    /// <summary>
    /// Gives instance-level access to the per-table metadata. Every implementation below forwards
    /// these two members to its own static TableName and ActiveColumns, so the interface and static
    /// paths always return the same values.
    /// </summary>
    public interface RawTable {
      string TableName { get; }
      List<string> ActiveColumns { get; }
    }

    /// <summary>
    /// One row of ZMOMENT. Its display name joins a month-day label with place names decoded from
    /// the reverse-location plist.
    /// </summary>
    public class Moment : RawTable {
      public static string TableName => "ZMOMENT";
      /// <summary>
      /// Explicit implementation, so the static member keeps the plain name and the interface
      /// member only forwards to it.
      /// </summary>
      string RawTable.TableName => TableName;
      List<string> RawTable.ActiveColumns => ActiveColumns;

      /// <summary>
      /// A new list is built on every read, so a caller can change the returned list without
      /// affecting later reads. Each name here matches one of the column properties declared below,
      /// in the same order.
      /// </summary>
      public static List<string> ActiveColumns => new List<string> { "Z_PK", "Z_ENT", "Z_OPT", "ZCACHEDCOUNT", "ZCACHEDPHOTOSCOUNT", "ZCACHEDVIDEOSCOUNT", "ZGENERATIONTYPE", "ZREVERSELOCATIONDATAISVALID", "ZTRASHEDSTATE", "ZMEGAMOMENTLIST", "ZMOMENTLIBRARY", "ZYEARMOMENTLIST", "Z_FOK_MOMENTLIBRARY", "Z_FOK_MEGAMOMENTLIST", "Z_FOK_YEARMOMENTLIST", "ZENDDATE", "ZMODIFICATIONDATE", "ZREPRESENTATIVEDATE", "ZSTARTDATE", "ZTITLE", "ZTITLE2", "ZTITLE3", "ZUUID", "ZAPPROXIMATELOCATIONDATA", "ZREVERSELOCATIONDATA" };
      /// <summary>
      /// Every column is nullable, so a missing value can be held as null instead of a default such
      /// as 0 or DateTime.MinValue.
      /// </summary>
      public long? Z_PK { get; set; }
      public long? Z_ENT { get; set; }
      public long? Z_OPT { get; set; }
      public long? ZCACHEDCOUNT { get; set; }
      public long? ZCACHEDPHOTOSCOUNT { get; set; }
      public long? ZCACHEDVIDEOSCOUNT { get; set; }
      public long? ZGENERATIONTYPE { get; set; }
      public long? ZREVERSELOCATIONDATAISVALID { get; set; }
      public long? ZTRASHEDSTATE { get; set; }
      public long? ZMEGAMOMENTLIST { get; set; }
      public long? ZMOMENTLIBRARY { get; set; }
      public long? ZYEARMOMENTLIST { get; set; }
      public long? Z_FOK_MOMENTLIBRARY { get; set; }
      public long? Z_FOK_MEGAMOMENTLIST { get; set; }
      public long? Z_FOK_YEARMOMENTLIST { get; set; }
      public DateTime? ZENDDATE { get; set; }
      public DateTime? ZMODIFICATIONDATE { get; set; }
      public DateTime? ZREPRESENTATIVEDATE { get; set; }
      public DateTime? ZSTARTDATE { get; set; }
      public string ZTITLE { get; set; }
      public string ZTITLE2 { get; set; }
      public string ZTITLE3 { get; set; }
      public string ZUUID { get; set; }
      public byte[] ZAPPROXIMATELOCATIONDATA { get; set; }
      public byte[] ZREVERSELOCATIONDATA { get; set; }

      /// <summary>
      /// Starts at 1 and is changed only by outside code. Only values greater than 1 change
      /// MonthDayString.
      /// </summary>
      public int MonthDayStringIncrement { get; set; } = 1;
      /// <summary>
      /// With no usable place name (null, empty or whitespace) only the date label is shown.
      /// Example: a date label of "Jun 05" and a CompoundedName of "Park, City" give "Jun 05 -
      /// Park, City".
      /// </summary>
      public string DisplayName => string.IsNullOrWhiteSpace(CompoundedName) ? MonthDayString : $"{MonthDayString} - {CompoundedName}";

      /// <summary>
      /// Prefers the representative date and falls back to the start date. It is null only when
      /// both are null.
      /// </summary>
      public DateTime? Date => ZREPRESENTATIVEDATE ?? ZSTARTDATE;
      /// <summary>
      /// Example: a default of "Jun 05" with an increment of 3 gives "Jun 05 (3)". If Date is null,
      /// the default is null, which concatenation treats as empty, so the result is "" or just "
      /// (3)".
      /// </summary>
      public string MonthDayString => MonthDayStringDefault + (MonthDayStringIncrement > 1 ? $" ({MonthDayStringIncrement})" : "");
      /// <summary>
      /// "MMM dd" uses the current culture's month abbreviation and a two-digit day, such as "Jun
      /// 05". It is null when Date is null.
      /// </summary>
      public string MonthDayStringDefault => Date?.ToString("MMM dd");

      /// <summary>
      /// Union keeps the first occurrence of each name in order: secondary names first, then
      /// primary names, then the suffix. Example: secondary ["Park", "City"] and primary ["City",
      /// "State"] give ["Park", "City", "State", suffix]. That sequence then goes through Compact
      /// and is joined with ", ", and both marker strings are removed from the joined text. A
      /// missing names list becomes an empty list, so either source may be absent.
      /// </summary>
      [MethodCache.Attributes.Cache]
      public string CompoundedName => (CompoundSecondaryNames_SortedNames ?? new List<string>()).Union(CompoundNames_SortedNames ?? new List<string>()).Union(new List<string> { CompoundNames_Suffix }).Compact().Join(", ").Replace("_$!<", "").Replace(">!$_", "");

      /// <summary>
      /// Each Moment gets its own DictionaryCache when it is constructed.
      /// </summary>
      private DictionaryCache Cache { get; set; } = new DictionaryCache();

      /// <summary>
      /// Parses the plist only when the blob is present. Because of the `as` cast, a plist whose
      /// root is not a dictionary gives null rather than an exception.
      /// </summary>
      [MethodCache.Attributes.Cache]
      public Dictionary<string, object> ReverseLocationData => ZREVERSELOCATIONDATA != null ? PlistCS.Plist.readPlist(ZREVERSELOCATIONDATA) as Dictionary<string, object> : null;

      /// <summary>
      /// Null-propagating: this is null when there is no reverse-location data or when the
      /// "compoundSecondaryNames" entry is not a dictionary.
      /// </summary>
      public Dictionary<string, object> CompoundSecondaryNames => ReverseLocationData?.ValueOrDefault("compoundSecondaryNames") as Dictionary<string, object>;
      /// <summary>
      /// The list must arrive as List&lt;object&gt;; any other type gives null. ToList forces Cast
      /// right away, so an element that is not a string throws InvalidCastException at this
      /// property.
      /// </summary>
      public List<string> CompoundSecondaryNames_SortedNames => (CompoundSecondaryNames?.ValueOrDefault("sortedNames") as List<object>)?.Cast<string>().ToList();

      /// <summary>
      /// Same lookup as CompoundSecondaryNames, but reads the "compoundNames" entry.
      /// </summary>
      public Dictionary<string, object> CompoundNames => ReverseLocationData?.ValueOrDefault("compoundNames") as Dictionary<string, object>;
      /// <summary>
      /// Same rules as CompoundSecondaryNames_SortedNames: null when the entry is missing or not a
      /// List&lt;object&gt;, and a non-string element throws here.
      /// </summary>
      public List<string> CompoundNames_SortedNames => (CompoundNames?.ValueOrDefault("sortedNames") as List<object>)?.Cast<string>().ToList();
      /// <summary>
      /// Null when the "nameSuffix" entry is missing or is not a string. CompoundedName still adds
      /// that null to its union.
      /// </summary>
      public string CompoundNames_Suffix => CompoundNames?.ValueOrDefault("nameSuffix") as string;

      /// <summary>
      /// Same decode pattern as ReverseLocationData, applied to the approximate-location blob.
      /// </summary>
      [MethodCache.Attributes.Cache]
      public Dictionary<string, object> LocationData => ZAPPROXIMATELOCATIONDATA != null ? PlistCS.Plist.readPlist(ZAPPROXIMATELOCATIONDATA) as Dictionary<string, object> : null;
    }

    /// <summary>
    /// One row of ZMOMENTLIST. Its granularity level decides both its kind and how its display name
    /// is formatted.
    /// </summary>
    public class MomentList : RawTable {
      string RawTable.TableName => TableName;
      List<string> RawTable.ActiveColumns => ActiveColumns;

      public static string TableName => "ZMOMENTLIST";
      /// <summary>
      /// Like every ActiveColumns list here, this builds a new list on each access.
      /// </summary>
      public static List<string> ActiveColumns => new List<string> { "Z_PK", "Z_ENT", "Z_OPT", "ZGENERATIONTYPE", "ZGRANULARITYLEVEL", "ZREVERSELOCATIONDATAISVALID", "ZSORTINDEX", "ZTRASHEDSTATE", "ZENDDATE", "ZREPRESENTATIVEDATE", "ZSTARTDATE", "ZTITLE", "ZTITLE2", "ZTITLE3", "ZUUID", "ZREVERSELOCATIONDATA" };

      public long? Z_PK { get; set; }
      public long? Z_ENT { get; set; }
      public long? Z_OPT { get; set; }
      public long? ZGENERATIONTYPE { get; set; }
      public long? ZGRANULARITYLEVEL { get; set; }
      public long? ZREVERSELOCATIONDATAISVALID { get; set; }
      public long? ZSORTINDEX { get; set; }
      public long? ZTRASHEDSTATE { get; set; }
      public DateTime? ZENDDATE { get; set; }
      public DateTime? ZREPRESENTATIVEDATE { get; set; }
      public DateTime? ZSTARTDATE { get; set; }
      public string ZTITLE { get; set; }
      public string ZTITLE2 { get; set; }
      public string ZTITLE3 { get; set; }
      public string ZUUID { get; set; }
      public byte[] ZREVERSELOCATIONDATA { get; set; }

      /// <summary>
      /// Unknown covers every granularity level other than the two that are mapped.
      /// </summary>
      public enum Kind { Mega, Year, Unknown }
      /// <summary>
      /// 20 maps to Year and 10 maps to Mega. Any other value, including null, falls through to
      /// Unknown, because a constant case never matches a null long?.
      /// </summary>
      public Kind GroupKind {
        get {
          switch (ZGRANULARITYLEVEL) {
            case 20: {
              return Kind.Year;
            }

            case 10: {
              return Kind.Mega;
            }
          }

          return Kind.Unknown;
        }
      }
      /// <summary>
      /// Built from GroupKind. Title columns are not used.
      /// </summary>
      public string DisplayName {
        get {
          switch (GroupKind) {
            case Kind.Mega: {
              // "d" is the culture's short date pattern. Example in en-US: a list running from
              // 2014-12-30 to 2015-01-03 shows "12/30/2014 - 1/3/2015". A null date leaves its
              // side empty, such as " - 1/3/2015".
              return $"{ZSTARTDATE?.ToString("d")} - {ZENDDATE?.ToString("d")}";
            }
            case Kind.Year: {
              // The start date comes first, and the representative date is used only when the
              // start date is missing.
              var startDate = ZSTARTDATE ?? ZREPRESENTATIVEDATE;
              var start = startDate?.ToString("yyyy");
              // With no end date the label is the start year alone, or "" when neither start date
              // is set.
              if (ZENDDATE == null)
                return start ?? "";

              var end = ZENDDATE?.ToString("yyyy");
              // Equal years collapse: 2014 to 2014 gives "2014", and 2014 to 2016 gives
              // "2014-2016". With no start date but an end of 2016, the strings differ and
              // interpolation turns the null into "", giving "-2016".
              var combined = (start == end) ? start : $"{start}-{end}";
              return combined ?? "";
            }

            default:
              // Returned for every GroupKind other than Mega and Year.
              return "Unknown Moment Collection";
          }
        }
      }

      /// <summary>
      /// This property has no Cache attribute, so each read runs readPlist again. A non-dictionary
      /// root gives null, as in Moment.
      /// </summary>
      public Dictionary<string, object> ReverseLocationData => ZREVERSELOCATIONDATA != null ? PlistCS.Plist.readPlist(ZREVERSELOCATIONDATA) as Dictionary<string, object> : null;
    }

    /// <summary>
    /// One row of ZGENERICASSET. It adds short aliases, a file path and a photo/video
    /// classification on top of the raw columns.
    /// </summary>
    public class GenericAsset : RawTable {
      string RawTable.TableName => TableName;
      List<string> RawTable.ActiveColumns => ActiveColumns;

      public static string TableName => "ZGENERICASSET";

      public static List<string> ActiveColumns => new List<string> { "Z_PK", "Z_ENT", "Z_OPT", "ZAVALANCHEPICKTYPE", "ZCLOUDDOWNLOADREQUESTS", "ZCLOUDHASCOMMENTSBYME", "ZCLOUDHASCOMMENTSCONVERSATION", "ZCLOUDHASUNSEENCOMMENTS", "ZCLOUDISDELETABLE", "ZCLOUDISMYASSET", "ZCLOUDLOCALSTATE", "ZCLOUDPLACEHOLDERKIND", "ZCOMPLETE", "ZCUSTOMRENDEREDVALUE", "ZFACEAREAPOINTS", "ZFAVORITE", "ZHASADJUSTMENTS", "ZHEIGHT", "ZHIDDEN", "ZKIND", "ZKINDSUBTYPE", "ZLOCALRESOURCESSTATE", "ZORIENTATION", "ZSAVEDASSETTYPE", "ZTHUMBNAILINDEX", "ZTRASHEDSTATE", "ZVIDEOCPDURATIONVALUE", "ZVIDEOCPVISIBILITYSTATE", "ZVISIBILITYSTATE", "ZWIDTH", "ZADDITIONALATTRIBUTES", "ZCLOUDFEEDASSETSENTRY", "ZMASTER", "ZMOMENT", "ZSEARCHDATA", "Z_FOK_CLOUDFEEDASSETSENTRY", "Z_FOK_MOMENT", "ZADDEDDATE", "ZADJUSTMENTTIMESTAMP", "ZCLOUDBATCHPUBLISHDATE", "ZCLOUDLASTVIEWEDCOMMENTDATE", "ZCLOUDSERVERPUBLISHDATE", "ZCURATIONSCORE", "ZDATECREATED", "ZDURATION", "ZFACEADJUSTMENTVERSION", "ZLASTSHAREDDATE", "ZLATITUDE", "ZLONGITUDE", "ZMODIFICATIONDATE", "ZSORTTOKEN", "ZTRASHEDDATE", "ZAVALANCHEUUID", "ZCLOUDASSETGUID", "ZCLOUDBATCHID", "ZCLOUDCOLLECTIONGUID", "ZCLOUDOWNERHASHEDPERSONID", "ZDIRECTORY", "ZFILENAME", "ZGROUPINGUUID", "ZMEDIAGROUPUUID", "ZORIGINALCOLORSPACE", "ZUNIFORMTYPEIDENTIFIER", "ZUUID", "ZLOCATIONDATA", "ZIMAGEURLDATA", "ZTHUMBNAILURLDATA", "ZWALLPAPEROPTIONSDATA" };
      public long? Z_PK { get; set; }
      public long? Z_ENT { get; set; }
      public long? Z_OPT { get; set; }
      public long? ZAVALANCHEPICKTYPE { get; set; }
      public long? ZCLOUDDOWNLOADREQUESTS { get; set; }
      public long? ZCLOUDHASCOMMENTSBYME { get; set; }
      public long? ZCLOUDHASCOMMENTSCONVERSATION { get; set; }
      public long? ZCLOUDHASUNSEENCOMMENTS { get; set; }
      public long? ZCLOUDISDELETABLE { get; set; }
      public long? ZCLOUDISMYASSET { get; set; }
      public long? ZCLOUDLOCALSTATE { get; set; }
      public long? ZCLOUDPLACEHOLDERKIND { get; set; }
      public long? ZCOMPLETE { get; set; }
      public long? ZCUSTOMRENDEREDVALUE { get; set; }
      public long? ZFACEAREAPOINTS { get; set; }
      public long? ZFAVORITE { get; set; }
      public long? ZHASADJUSTMENTS { get; set; }
      public long? ZHEIGHT { get; set; }
      public long? ZHIDDEN { get; set; }
      public long? ZKIND { get; set; }
      public long? ZKINDSUBTYPE { get; set; }
      public long? ZLOCALRESOURCESSTATE { get; set; }
      public long? ZORIENTATION { get; set; }
      public long? ZSAVEDASSETTYPE { get; set; }
      public long? ZTHUMBNAILINDEX { get; set; }
      public long? ZTRASHEDSTATE { get; set; }
      public long? ZVIDEOCPDURATIONVALUE { get; set; }
      public long? ZVIDEOCPVISIBILITYSTATE { get; set; }
      public long? ZVISIBILITYSTATE { get; set; }
      public long? ZWIDTH { get; set; }
      public long? ZADDITIONALATTRIBUTES { get; set; }
      public long? ZCLOUDFEEDASSETSENTRY { get; set; }
      public long? ZMASTER { get; set; }
      public long? ZMOMENT { get; set; }
      public long? ZSEARCHDATA { get; set; }
      public long? Z_FOK_CLOUDFEEDASSETSENTRY { get; set; }
      public long? Z_FOK_MOMENT { get; set; }
      public DateTime? ZADDEDDATE { get; set; }
      public DateTime? ZADJUSTMENTTIMESTAMP { get; set; }
      public DateTime? ZCLOUDBATCHPUBLISHDATE { get; set; }
      public DateTime? ZCLOUDLASTVIEWEDCOMMENTDATE { get; set; }
      public DateTime? ZCLOUDSERVERPUBLISHDATE { get; set; }
      public double? ZCURATIONSCORE { get; set; }
      public DateTime? ZDATECREATED { get; set; }
      public double? ZDURATION { get; set; }
      public DateTime? ZFACEADJUSTMENTVERSION { get; set; }
      public DateTime? ZLASTSHAREDDATE { get; set; }
      public double? ZLATITUDE { get; set; }
      public double? ZLONGITUDE { get; set; }
      public DateTime? ZMODIFICATIONDATE { get; set; }
      public double? ZSORTTOKEN { get; set; }
      public DateTime? ZTRASHEDDATE { get; set; }
      public string ZAVALANCHEUUID { get; set; }
      public string ZCLOUDASSETGUID { get; set; }
      public string ZCLOUDBATCHID { get; set; }
      public string ZCLOUDCOLLECTIONGUID { get; set; }
      public string ZCLOUDOWNERHASHEDPERSONID { get; set; }
      public string ZDIRECTORY { get; set; }
      public string ZFILENAME { get; set; }
      public string ZGROUPINGUUID { get; set; }
      public string ZMEDIAGROUPUUID { get; set; }
      public string ZORIGINALCOLORSPACE { get; set; }
      public string ZUNIFORMTYPEIDENTIFIER { get; set; }
      public string ZUUID { get; set; }
      public byte[] ZLOCATIONDATA { get; set; }
      public byte[] ZIMAGEURLDATA { get; set; }
      public byte[] ZTHUMBNAILURLDATA { get; set; }
      public byte[] ZWALLPAPEROPTIONSDATA { get; set; }

      /// <summary>
      /// -1 stands in for a null primary key, so callers get a non-nullable long.
      /// </summary>
      public long ID => Z_PK ?? -1;
      public string Directory => ZDIRECTORY;
      public string FileName => ZFILENAME;
      /// <summary>
      /// Null when ZDIRECTORY is null. Otherwise the directory and file name are combined through
      /// the UriCombine extension.
      /// </summary>
      public string Path => Directory?.UriCombine(FileName);
      public string UUID => ZUUID;
      public string UTI => ZUNIFORMTYPEIDENTIFIER;

      public enum Kind { Photo, Video, Unknown }
      /// <summary>
      /// The comparison is exact. For example, "public.jpeg" is a Photo, while "public.heic" or
      /// "PUBLIC.JPEG" is Unknown.
      /// </summary>
      public Kind AssetKind {
        get {
          // UTI?.In yields a bool?, and "== true" turns the null that a missing UTI produces into
          // false, so a null UTI moves on to the next check.
          if (UTI?.In("public.jpeg", "public.png") == true)
            return Kind.Photo;

          // String equality in C# is ordinal and case-sensitive. A null UTI fails this test and
          // ends as Unknown.
          if (UTI == "com.apple.quicktime-movie")
            return Kind.Video;

          return Kind.Unknown;
        }
      }

      /// <summary>
      /// Gives the ZMASTER column, or -1 when it is null, using the same sentinel as ID.
      /// </summary>
      public long CloudMasterId => ZMASTER ?? -1;
    }

    /// <summary>
    /// One row of ZGENERICALBUM. It carries only raw column properties and has no derived members.
    /// </summary>
    public class GenericAlbum : RawTable {
      string RawTable.TableName => TableName;
      List<string> RawTable.ActiveColumns => ActiveColumns;

      public static string TableName => "ZGENERICALBUM";

      public static List<string> ActiveColumns => new List<string> { "Z_PK", "Z_ENT", "Z_OPT", "ZCACHEDCOUNT", "ZCACHEDPHOTOSCOUNT", "ZCACHEDVIDEOSCOUNT", "ZCLOUDLOCALSTATE", "ZCUSTOMSORTASCENDING", "ZCUSTOMSORTKEY", "ZISPINNED", "ZKIND", "ZPENDINGITEMSCOUNT", "ZPENDINGITEMSTYPE", "ZSYNCEVENTORDERKEY", "ZTRASHEDSTATE", "ZCUSTOMKEYASSET", "ZKEYASSET", "ZPARENTFOLDER", "ZSECONDARYKEYASSET", "ZTERTIARYKEYASSET", "ZCLOUDALBUMSUBTYPE", "ZCLOUDMULTIPLECONTRIBUTORSENABLED", "ZCLOUDMULTIPLECONTRIBUTORSENABLEDLOCAL", "ZCLOUDNOTIFICATIONSENABLED", "ZCLOUDOWNEREMAILKEY", "ZCLOUDOWNERISWHITELISTED", "ZCLOUDPUBLICURLENABLED", "ZCLOUDPUBLICURLENABLEDLOCAL", "ZCLOUDRELATIONSHIPSTATE", "ZCLOUDRELATIONSHIPSTATELOCAL", "ZHASUNSEENCONTENT", "ZISOWNED", "ZUNSEENASSETSCOUNT", "ZKEYASSETFACEIDENTIFIER", "ZKEYASSETFACETHUMBNAILINDEX", "ZWALLPAPERALBUMTYPE", "Z_FOK_PARENTFOLDER", "ZENDDATE", "ZSTARTDATE", "ZTRASHEDDATE", "ZCLOUDCREATIONDATE", "ZCLOUDLASTCONTRIBUTIONDATE", "ZCLOUDLASTINTERESTINGCHANGEDATE", "ZCLOUDSUBSCRIPTIONDATE", "ZCLOUDGUID", "ZIMPORTSESSIONID", "ZTITLE", "ZUUID", "ZCLOUDOWNERFIRSTNAME", "ZCLOUDOWNERFULLNAME", "ZCLOUDOWNERHASHEDPERSONID", "ZCLOUDOWNERLASTNAME", "ZCLOUDPERSONID", "ZPUBLICURL", "ZCUSTOMQUERYTYPE", "ZCLOUDMETADATA", "ZCUSTOMQUERYPARAMETERS" };
      public long? Z_PK { get; set; }
      public long? Z_ENT { get; set; }
      public long? Z_OPT { get; set; }
      public long? ZCACHEDCOUNT { get; set; }
      public long? ZCACHEDPHOTOSCOUNT { get; set; }
      public long? ZCACHEDVIDEOSCOUNT { get; set; }
      public long? ZCLOUDLOCALSTATE { get; set; }
      public long? ZCUSTOMSORTASCENDING { get; set; }
      public long? ZCUSTOMSORTKEY { get; set; }
      public long? ZISPINNED { get; set; }
      public long? ZKIND { get; set; }
      public long? ZPENDINGITEMSCOUNT { get; set; }
      public long? ZPENDINGITEMSTYPE { get; set; }
      public long? ZSYNCEVENTORDERKEY { get; set; }
      public long? ZTRASHEDSTATE { get; set; }
      public long? ZCUSTOMKEYASSET { get; set; }
      public long? ZKEYASSET { get; set; }
      public long? ZPARENTFOLDER { get; set; }
      public long? ZSECONDARYKEYASSET { get; set; }
      public long? ZTERTIARYKEYASSET { get; set; }
      public long? ZCLOUDALBUMSUBTYPE { get; set; }
      public long? ZCLOUDMULTIPLECONTRIBUTORSENABLED { get; set; }
      public long? ZCLOUDMULTIPLECONTRIBUTORSENABLEDLOCAL { get; set; }
      public long? ZCLOUDNOTIFICATIONSENABLED { get; set; }
      public long? ZCLOUDOWNEREMAILKEY { get; set; }
      public long? ZCLOUDOWNERISWHITELISTED { get; set; }
      public long? ZCLOUDPUBLICURLENABLED { get; set; }
      public long? ZCLOUDPUBLICURLENABLEDLOCAL { get; set; }
      public long? ZCLOUDRELATIONSHIPSTATE { get; set; }
      public long? ZCLOUDRELATIONSHIPSTATELOCAL { get; set; }
      public long? ZHASUNSEENCONTENT { get; set; }
      public long? ZISOWNED { get; set; }
      public long? ZUNSEENASSETSCOUNT { get; set; }
      public long? ZKEYASSETFACEIDENTIFIER { get; set; }
      public long? ZKEYASSETFACETHUMBNAILINDEX { get; set; }
      public long? ZWALLPAPERALBUMTYPE { get; set; }
      public long? Z_FOK_PARENTFOLDER { get; set; }
      public DateTime? ZENDDATE { get; set; }
      public DateTime? ZSTARTDATE { get; set; }
      public DateTime? ZTRASHEDDATE { get; set; }
      public DateTime? ZCLOUDCREATIONDATE { get; set; }
      public DateTime? ZCLOUDLASTCONTRIBUTIONDATE { get; set; }
      public DateTime? ZCLOUDLASTINTERESTINGCHANGEDATE { get; set; }
      public DateTime? ZCLOUDSUBSCRIPTIONDATE { get; set; }
      public string ZCLOUDGUID { get; set; }
      public string ZIMPORTSESSIONID { get; set; }
      public string ZTITLE { get; set; }
      public string ZUUID { get; set; }
      public string ZCLOUDOWNERFIRSTNAME { get; set; }
      public string ZCLOUDOWNERFULLNAME { get; set; }
      public string ZCLOUDOWNERHASHEDPERSONID { get; set; }
      public string ZCLOUDOWNERLASTNAME { get; set; }
      public string ZCLOUDPERSONID { get; set; }
      public string ZPUBLICURL { get; set; }
      public string ZCUSTOMQUERYTYPE { get; set; }
      public byte[] ZCLOUDMETADATA { get; set; }
      public byte[] ZCUSTOMQUERYPARAMETERS { get; set; }
    }

    /// <summary>
    /// One row of ZPERSON. It adds a display label built from the name, key and face count.
    /// </summary>
    public class Person : RawTable {
      string RawTable.TableName => TableName;
      List<string> RawTable.ActiveColumns => ActiveColumns;

      public static string TableName => "ZPERSON";
      public static List<string> ActiveColumns => new List<string> { "Z_PK", "Z_ENT", "Z_OPT", "ZCLOUDLOCALSTATE", "ZFACECOUNT", "ZINPERSONNAMINGMODEL", "ZMANUALORDER", "ZTYPE", "ZVERIFIED", "ZASSOCIATEDFACEGROUP", "ZKEYFACE", "ZDISPLAYNAME", "ZFULLNAME", "ZPERSONUUID", "ZPERSONURI", "ZCONTACTMATCHINGDICTIONARY" };

      public long? Z_PK { get; set; }
      public long? Z_ENT { get; set; }
      public long? Z_OPT { get; set; }
      public long? ZCLOUDLOCALSTATE { get; set; }
      public long? ZFACECOUNT { get; set; }
      public long? ZINPERSONNAMINGMODEL { get; set; }
      public long? ZMANUALORDER { get; set; }
      public long? ZTYPE { get; set; }
      public long? ZVERIFIED { get; set; }
      public long? ZASSOCIATEDFACEGROUP { get; set; }
      public long? ZKEYFACE { get; set; }
      public string ZDISPLAYNAME { get; set; }
      public string ZFULLNAME { get; set; }
      public string ZPERSONUUID { get; set; }
      public string ZPERSONURI { get; set; }
      public byte[] ZCONTACTMATCHINGDICTIONARY { get; set; }

      /// <summary>
      /// Only null triggers the fallback, so an empty ZDISPLAYNAME stays empty. Example: a null
      /// name with Z_PK 42 and ZFACECOUNT 7 gives "Person #42 (7 photos)". A null ZFACECOUNT leaves
      /// the count blank, as in "Ann ( photos)".
      /// </summary>
      public string DisplayName => $"{ZDISPLAYNAME ?? $"Person #{Z_PK}"} ({ZFACECOUNT} photos)";
    }

    /// <summary>
    /// Reads only two columns of ZCLOUDMASTER, so any other column of this table is never loaded
    /// into this type.
    /// </summary>
    public class CloudMaster : RawTable {
      string RawTable.TableName => TableName;
      List<string> RawTable.ActiveColumns => ActiveColumns;

      public static string TableName => "ZCLOUDMASTER";
      public static List<string> ActiveColumns => new List<string> { "Z_PK","ZORIGINALFILENAME" };

      public long? Z_PK { get; set; }
      public string ZORIGINALFILENAME { get; set; }

      public string OriginalFileName => ZORIGINALFILENAME;
    }

    /// <summary>
    /// One row of ZDETECTEDFACE. It turns the stored normalized face position and size into a crop
    /// rectangle in source pixels.
    /// </summary>
    public class DetectedFace : RawTable {
      string RawTable.TableName => TableName;
      List<string> RawTable.ActiveColumns => ActiveColumns;

      public static string TableName => "ZDETECTEDFACE";
      public static List<string> ActiveColumns => new List<string> { "Z_PK", "Z_ENT", "Z_OPT", "ZASSETVISIBLE", "ZCLOUDLOCALSTATE", "ZCLUSTERSEQUENCENUMBER", "ZCONFIRMEDFACECROPGENERATIONSTATE", "ZEXPRESSIONTYPE1", "ZEXPRESSIONTYPE2", "ZEXPRESSIONTYPE3", "ZFACEALGORITHMVERSION", "ZHASSMILE", "ZHIDDEN", "ZISINTRASH", "ZISLEFTEYECLOSED", "ZISRIGHTEYECLOSED", "ZMANUAL", "ZNAMESOURCE", "ZQUALITYMEASURE", "ZSOURCEHEIGHT", "ZSOURCEWIDTH", "ZASSET", "Z27_ASSET", "ZFACECROP", "ZFACEGROUP", "ZFACEGROUPBEINGKEYFACE", "ZFACEPRINT", "ZPERSON", "ZPERSONBEINGKEYFACE", "ZADJUSTMENTVERSION", "ZBLURSCORE", "ZCENTERX", "ZCENTERY", "ZEXPRESSIONCONFIDENCE", "ZEXPRESSIONSCORE1", "ZEXPRESSIONSCORE2", "ZEXPRESSIONSCORE3", "ZLEFTEYEX", "ZLEFTEYEY", "ZMOUTHX", "ZMOUTHY", "ZPOSEPITCH", "ZPOSEROLL", "ZPOSEYAW", "ZRIGHTEYEX", "ZRIGHTEYEY", "ZSIZE", "ZMASTERIDENTIFIER", "ZUUID" };

      public long? Z_PK { get; set; }
      public long? Z_ENT { get; set; }
      public long? Z_OPT { get; set; }
      public long? ZASSETVISIBLE { get; set; }
      public long? ZCLOUDLOCALSTATE { get; set; }
      public long? ZCLUSTERSEQUENCENUMBER { get; set; }
      public long? ZCONFIRMEDFACECROPGENERATIONSTATE { get; set; }
      public long? ZEXPRESSIONTYPE1 { get; set; }
      public long? ZEXPRESSIONTYPE2 { get; set; }
      public long? ZEXPRESSIONTYPE3 { get; set; }
      public long? ZFACEALGORITHMVERSION { get; set; }
      public long? ZHASSMILE { get; set; }
      public long? ZHIDDEN { get; set; }
      public long? ZISINTRASH { get; set; }
      public long? ZISLEFTEYECLOSED { get; set; }
      public long? ZISRIGHTEYECLOSED { get; set; }
      public long? ZMANUAL { get; set; }
      public long? ZNAMESOURCE { get; set; }
      public long? ZQUALITYMEASURE { get; set; }
      public long? ZSOURCEHEIGHT { get; set; }
      public long? ZSOURCEWIDTH { get; set; }
      public long? ZASSET { get; set; }
      public long? Z27_ASSET { get; set; }
      public long? ZFACECROP { get; set; }
      public long? ZFACEGROUP { get; set; }
      public long? ZFACEGROUPBEINGKEYFACE { get; set; }
      public long? ZFACEPRINT { get; set; }
      public long? ZPERSON { get; set; }
      public long? ZPERSONBEINGKEYFACE { get; set; }
      public DateTime? ZADJUSTMENTVERSION { get; set; }
      public double? ZBLURSCORE { get; set; }
      public double? ZCENTERX { get; set; }
      public double? ZCENTERY { get; set; }
      public double? ZEXPRESSIONCONFIDENCE { get; set; }
      public double? ZEXPRESSIONSCORE1 { get; set; }
      public double? ZEXPRESSIONSCORE2 { get; set; }
      public double? ZEXPRESSIONSCORE3 { get; set; }
      public double? ZLEFTEYEX { get; set; }
      public double? ZLEFTEYEY { get; set; }
      public double? ZMOUTHX { get; set; }
      public double? ZMOUTHY { get; set; }
      public double? ZPOSEPITCH { get; set; }
      public double? ZPOSEROLL { get; set; }
      public double? ZPOSEYAW { get; set; }
      public double? ZRIGHTEYEX { get; set; }
      public double? ZRIGHTEYEY { get; set; }
      public double? ZSIZE { get; set; }
      public string ZMASTERIDENTIFIER { get; set; }
      public string ZUUID { get; set; }

      /// <summary>
      /// Null dimensions and coordinates become 0. A face with no source width therefore yields a
      /// zero radius and a zero-width rectangle.
      /// </summary>
      public long SourceWidth => ZSOURCEWIDTH ?? 0;
      public long SourceHeight => ZSOURCEHEIGHT ?? 0;
      public double CenterX => ZCENTERX ?? 0;
      public double CenterY => ZCENTERY ?? 0;
      public double Size => ZSIZE ?? 0;

      /// <summary>
      /// Size is scaled by the width and used as a radius, and the center is scaled by the source
      /// dimensions. Y is flipped with (1 - CenterY), so CenterY is read from the bottom edge while
      /// the rectangle is measured from the top. Example: 4000x3000 with Size 0.1 and center (0.5,
      /// 0.25) gives a radius of 400 and a center of (2000, 2250). The rectangle is then left 1600,
      /// top 1850, 800 by 800.
      /// </summary>
      public Rectangle FaceCropRect {
        get {
          double faceRadius = SourceWidth * Size;
          double cx = SourceWidth * CenterX;
          double cy = SourceHeight * (1 - CenterY);

          // Clamps left and top to 0 when the circle reaches past the image edge. The int cast
          // truncates any fraction toward zero.
          int left = (int) Math.Max(0, cx - faceRadius);
          int top = (int) Math.Max(0, cy - faceRadius);
          // Caps width and height at the space left to the right and bottom edges. Example: left
          // 3500 on a 4000-wide source with a radius of 400 gives a width of 500 instead of 800.
          int width = (int) Math.Min(SourceWidth - left, faceRadius * 2);
          int height = (int) Math.Min(SourceHeight - top, faceRadius * 2);

          return new Rectangle(left, top, width, height);
        }
      }
    }
  }
}
