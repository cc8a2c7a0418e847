/*
 * Declares managed views of COM interfaces from an external type library, so the program can list,
 * look up and edit tracks and playlists through COM interop. Each interface is a ComImport type
 * with a fixed GUID plus TypeIdentifier, so the runtime matches it to the server's interface by
 * that identity rather than by which assembly declared it. Looking up a playlist by name yields an
 * IITPlaylist. A track collection can be counted, indexed, enumerated or searched by a two-part ID
 * to get IITTrack objects, whose text and number fields can be read and written. Every accessor
 * carries a DispId that has to equal the server's dispatch ID.
 */
namespace iTunesLib {
    using System.Runtime.InteropServices;
    using System;
    
    
    /// <summary>
    /// Read-only collection of tracks that can be walked two ways: Count together with the
    /// positional indexer, or foreach through the inherited IEnumerable.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("755D76F1-6B85-4CE4-8F5F-F88D9743DCD8")]
    [System.Runtime.InteropServices.TypeIdentifierAttribute()]
    public interface IITTrackCollection : System.Collections.IEnumerable {
        
        /// <summary>
        /// Each read of Count is a call into the server, so a loop over the indexer is best served
        /// by reading it once before the loop.
        /// </summary>
        int Count {
            [System.Runtime.InteropServices.DispIdAttribute(1610743808)]
            get;
        }
        
        /// <summary>
        /// Index is marked In, so it only travels to the server and is never copied back. The
        /// result is marshaled as a COM interface pointer, and which Index values are accepted is
        /// decided by the server.
        /// </summary>
        IITTrack this[[System.Runtime.InteropServices.InAttribute()] int Index] {
            [System.Runtime.InteropServices.DispIdAttribute(0)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
        
        /// <summary>
        /// SpecialName marks this as an accessor-style member, yet C# code calls it as a plain
        /// method, for example tracks.get_ItemByPersistentID(hi, lo). The identifier is given as
        /// two 32-bit ints, highID and lowID, rather than one 64-bit value, so callers supply both
        /// halves separately.
        /// </summary>
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.InteropServices.DispIdAttribute(1610743813)]
        [System.Runtime.CompilerServices.SpecialName()]
        IITTrack get_ItemByPersistentID([System.Runtime.InteropServices.InAttribute()] int highID, [System.Runtime.InteropServices.InAttribute()] int lowID);
    }
    
    /// <summary>
    /// Enumerable collection of playlists whose only declared member is a lookup by name.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("FF194254-909D-4437-9C50-3AAC2AE6305C")]
    [System.Runtime.InteropServices.TypeIdentifierAttribute()]
    public interface IITPlaylistCollection : System.Collections.IEnumerable {
        
        /// <summary>
        /// IndexerName gives the indexer the member name ItemByName instead of the default Item, to
        /// match the server's member. C# callers still write playlists["name"], and the name is
        /// converted to a BSTR for the call.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("ItemByName")]
        IITPlaylist this[[System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Name] {
            [System.Runtime.InteropServices.DispIdAttribute(1610743810)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            get;
        }
    }
    
    /// <summary>
    /// Holds a single track's fields. A property's getter and setter share one DispId, because COM
    /// binds a property's get and put to the same dispatch ID and tells them apart by the kind of
    /// call. Every setter is a call into the server rather than a stored field.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("4CB0915D-1E54-4727-BAF3-CE6CC9A225A1")]
    [System.Runtime.InteropServices.TypeIdentifierAttribute()]
    public interface IITTrack : IITObject {
        
        string Name {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.InteropServices.DispIdAttribute(1610743809)]
            get;
            // The new string is marked In and marshaled as a BSTR, so the server receives the text
            // and nothing is written back into the caller's variable.
            [System.Runtime.InteropServices.DispIdAttribute(1610743809)]
            [param: System.Runtime.InteropServices.InAttribute()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Has only a getter, so managed code can read this identifier but cannot assign it.
        /// </summary>
        int trackID {
            [System.Runtime.InteropServices.DispIdAttribute(1610743814)]
            get;
        }
        
        string Album {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.InteropServices.DispIdAttribute(1610809349)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809349)]
            [param: System.Runtime.InteropServices.InAttribute()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        string Artist {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.InteropServices.DispIdAttribute(1610809351)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809351)]
            [param: System.Runtime.InteropServices.InAttribute()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Integer properties need no MarshalAs because an int maps directly to a 32-bit COM
        /// integer; only In is applied to the value being set.
        /// </summary>
        int BPM {
            [System.Runtime.InteropServices.DispIdAttribute(1610809354)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809354)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
        
        string Comment {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.InteropServices.DispIdAttribute(1610809356)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809356)]
            [param: System.Runtime.InteropServices.InAttribute()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        string Composer {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.InteropServices.DispIdAttribute(1610809360)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809360)]
            [param: System.Runtime.InteropServices.InAttribute()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        int DiscCount {
            [System.Runtime.InteropServices.DispIdAttribute(1610809363)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809363)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
        
        int DiscNumber {
            [System.Runtime.InteropServices.DispIdAttribute(1610809365)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809365)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
        
        /// <summary>
        /// Start and Finish are plain ints with no unit or range checks on the managed side, so
        /// whatever is assigned is passed to the server unchanged.
        /// </summary>
        int Finish {
            [System.Runtime.InteropServices.DispIdAttribute(1610809372)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809372)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
        
        string Genre {
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.InteropServices.DispIdAttribute(1610809374)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809374)]
            [param: System.Runtime.InteropServices.InAttribute()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        int PlayedCount {
            [System.Runtime.InteropServices.DispIdAttribute(1610809380)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809380)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
        
        /// <summary>
        /// Rating is passed through as a raw int; any scale or limit is enforced by the server, not
        /// by this interface.
        /// </summary>
        int Rating {
            [System.Runtime.InteropServices.DispIdAttribute(1610809385)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809385)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
        
        int Start {
            [System.Runtime.InteropServices.DispIdAttribute(1610809389)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809389)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
        
        int TrackCount {
            [System.Runtime.InteropServices.DispIdAttribute(1610809392)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809392)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
        
        int TrackNumber {
            [System.Runtime.InteropServices.DispIdAttribute(1610809394)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809394)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
        
        int VolumeAdjustment {
            [System.Runtime.InteropServices.DispIdAttribute(1610809396)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809396)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
        
        /// <summary>
        /// Like the other setters, assigning Year surfaces a failure HRESULT from the server as a
        /// managed exception at the point of assignment.
        /// </summary>
        int Year {
            [System.Runtime.InteropServices.DispIdAttribute(1610809398)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1610809398)]
            [param: System.Runtime.InteropServices.InAttribute()]
            set;
        }
    }
}
