/*
 * Represents one file or folder entry of a device backup, built either from a manifest database
 * row, whose attribute blob may need decrypting with a salt, or from an MBFileRecord. Identity
 * properties read the record first and fall back to the row dictionary, while size and key come
 * from a keyed-archive plist parsed lazily from the attribute bytes. Children come from the mbdb
 * reader's node list filtered by IsChildNode, or else from the database reader. The on-disk file
 * is found through LocalPath; encrypted entries are decrypted once under a lock into
 * DecryptedPath, or read straight into memory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using iExplorer.PlistCS;
using static iExplorer.Ext;
using iExplorer.Backup_Management.IOSBackupLib;
using iExplorer.Utilities;
using SharpRaven.Data;

namespace iExplorer.Backup_Management
{
    public class MPDeviceBackupNode
    {
        private Dictionary<string, object> _file;
        private string _name;
        private DictionaryCache Cache { get; } = new DictionaryCache();

        public MPDeviceBackupNode( Dictionary<string, object> rawData, byte[] salt, MPDeviceBackup deviceBackup, ManifestDBReader dbReader )
        {
            this.RawSQLData = rawData;
            this.DBReader = dbReader;
            this.DeviceBackup = deviceBackup;
            if( salt != null )
            {
                // With a salt, the "file" column holds base64 text as UTF-8 bytes, which is
                // decoded and then decrypted; without a decryptor fileInfoData ends up null.
                var inf = Convert.FromBase64String( Encoding.UTF8.GetString( this.RawSQLData[ "file" ] as byte[] ) );
                this.fileInfoData = deviceBackup.Decryptor?.DecryptFileAttributes( inf, salt );
            }
            else
            {
                this.fileInfoData = this.RawSQLData[ "file" ] as byte[];
            }

            // A row-built node needs an integer "flags" value, since isDir.Value throws when isDir
            // is null.
            this.IsFolder = this.isDir.Value;
        }

        public MPDeviceBackupNode( MBFileRecord fr, MPDeviceBackup deviceBackup )
        {
            this.FileRecord = fr;
            this.DeviceBackup = deviceBackup;
            this.IsFolder = fr.IsDirectory;
        }

        public MBFileRecord FileRecord { get; }
        public Dictionary<string, object> RawSQLData { get; }
        public ManifestDBReader DBReader { get; }
        public string fileID => this.FileRecord?.key ?? this.RawSQLData[ "fileID" ] as string;
        public string domain => this.FileRecord?.Domain ?? this.RawSQLData[ "domain" ] as string;
        public string relativePath => this.FileRecord?.RelativePath ?? this.RawSQLData[ "relativePath" ] as string;

        /// <summary>
        /// Nodes built from a record have no row and report 0. Bit 2 marks a directory, so flags 6
        /// gives isDir true and flags 1 gives false.
        /// </summary>
        public long? flags => RawSQLData == null ? 0L : RawSQLData.ValueOrDefault( "flags" ) as long?;

        public bool? isDir => this.FileRecord?.IsDirectory ?? ( flags.HasValue ? ( flags & 2 ) != 0 : (bool?)null );

        public byte[] fileInfoData { get; }

        public Dictionary<string, object> file
        {
            get
            {
                if( this._file == null && this.fileInfoData != null )
                {
                    // Parsed on first access only; if the plist is not a dictionary, _file stays
                    // null and the next access parses again.
                    this._file = Plist.readPlist( this.fileInfoData ) as Dictionary<string, object>;
                }

                return this._file;
            }
        }

        public List<object> fileObjects => this.file[ "$objects" ] as List<object>;

        public Dictionary<string, object> fileProperties
        {
            get
            {

                // The "$top" root is an index into "$objects". A missing root becomes
                // int.MaxValue, which fails the bounds check and yields null; root 1 selects
                // fileObjects[1].
                int num = (int?)( (ulong?)( this.file.ValueOrDefault( "$top" ) as Dictionary<string, object> ).ValueOrDefault( "root" ) ) ?? int.MaxValue;
                if( num >= this.fileObjects.Count )
                {
                    return null;
                }

                return this.fileObjects[ num ] as Dictionary<string, object>;
            }
        }

        public long fileSize =>
        FileRecord?.FileLength ?? ( fileProperties.ValueOrDefault( "Size" ) as IConvertible )?.ToInt64( null ) ?? 0;

        public byte[] fileEncryptionKey
        {
            get
            {
                if( this.FileRecord != null )
                    return this.FileRecord.EncryptionKey;
                // The archived "EncryptionKey" is another "$objects" index, and the entry it
                // points to holds the raw key bytes under "NS.data".
                int? num = (int?)( (ulong?)this.fileProperties.ValueOrDefault( "EncryptionKey" ) );
                if( num.HasValue )
                {
                    Dictionary<string, object> fileProperty = this.fileObjects[ num.Value ] as Dictionary<string, object>;
                    return fileProperty.ValueOrDefault( "NS.data" ) as byte[];
                }

                return null;
            }
        }

        private MPDeviceBackup DeviceBackup { get; }

        private WeakReference<MPDeviceBackupNode> _DomainRoot { get; }

        private MPDeviceBackupNode DomainRoot => _DomainRoot.Ref();

        public string DomainName => this.domain ?? this.DomainRoot.DomainName;

        /// <summary>
        /// For "AppDomain-com.x", the group is "AppDomain" and the subgroup "com.x"; for
        /// "AppDomain-a-b" the subgroup is only "a".
        /// </summary>
        public string DomainGroup => this.DomainName.Split( '-' ).First();

        public string DomainSubGroup => this.DomainName.Split( '-' ).Length <= 1 ? null : this.DomainName.Split( '-' )[ 1 ];

        public List<MPDeviceBackupNode> Children
        {
            get
            {
                const string cacheKey = "iExplorer.Backup_Management.MPDeviceBackupNode.Children";
                if( Cache.Contains( cacheKey ) )
                    return Cache.Retrieve<List<MPDeviceBackupNode>>( cacheKey );

                // A non-null mbdb result is returned without being cached, so it is filtered again
                // on every access; only the database result is stored, and that includes null.
                var nodes = this.DeviceBackup.mbdbReader?.BackupNodes.FindAll( ( x ) => IsChildNode( x ) );
                if( nodes != null )
                    return nodes;

                nodes = this.DBReader?.ReadChildNodes( this.domain, this.relativePath );
                Cache.Store( cacheKey, nodes );
                return nodes;
            }
        }

        /// <summary>
        /// Only direct children match. For parent "Library", "Library/Preferences" is a child and
        /// "Library/Preferences/x.plist" is not, nor is the sibling "Library.old".
        /// </summary>
        public bool IsChildNode( MPDeviceBackupNode n ) => !object.Equals( n, this ) && n.domain == this.domain && ( this.relativePath == "" || n.relativePath.StartsWith( this.relativePath + "/" ) ) && !n.relativePath.Substring( this.relativePath.Length + 1 ).Contains( '/' );

        public bool IsFolder { get; }

        public string Name => this.relativePath?.Split( '/' ).LastOrDefault() ?? this._name;

        public string VirtualPath { get; }

        /// <summary>
        /// Record-based backups keep each file directly under its ID, while database-based ones use
        /// a subfolder named by the ID's first two characters, so ID "ab12" resolves to
        /// Location/ab/ab12.
        /// </summary>
        private string LocalPath => this.FileRecord != null ? Path.Combine( this.DeviceBackup.Location, this.fileID ) : Path.Combine( this.DeviceBackup.Location, this.fileID.Substring( 0, 2 ), this.fileID );

        /// <summary>
        /// For encrypted entries this is null until GetDecryptedPath has run.
        /// </summary>
        public string CachedPath => EncryptionKey != null ? DecryptedPath : LocalPath;
        
        public byte[] EncryptionKey => fileEncryptionKey;

        public long? FileLength
        {
            get
            {
                const string cacheKey = "iExplorer.Backup_Management.MPDeviceBackupNode.FileLength";
                if( Cache.Contains( cacheKey ) )
                    return Cache.Retrieve<long?>( cacheKey );

                // The first result is cached, so a length taken before decryption stays the local
                // file's length, or null if no file existed.
                var path = this.DecryptedPath ?? this.LocalPath;
                long? length = File.Exists( path ) ? new FileInfo( path ).Length : (long?)null;
                Cache.Store( cacheKey, length );
                return length;
            }
        }

        public MPDeviceBackupNode ChildWithPath( string path, bool createIfMissing = true )
        {
            // Empty pieces are dropped, so "/a//b/" walks "a" then "b", and an empty path returns
            // this node.
            List<string> components = path.Split( '/' ).Where( ( x ) => !string.IsNullOrEmpty( x ) ).ToList();
            var name = components.PopAt( 0 );
            if( string.IsNullOrEmpty( name ) )
            {
                return this;
            }

            var match = this.Children.Find( ( x ) => x.Name == name );
            return components.Count != 0 ? match?.ChildWithPath( components.Join( "/" ) ) : match;
        }


        public string DecryptedPath { get; set; }

        public string GetDecryptedPath()
        {
            if( this.DecryptedPath != null )
                return this.DecryptedPath;
            // The second null check inside the lock stops two threads from decrypting the same
            // item.
            lock( this )
            {
                if( this.DecryptedPath == null )
                {
                    if( this.EncryptionKey == null )
                    {
                        this.DecryptedPath = this.LocalPath;
                    }
                    else
                    {
                        try
                        {
                            this.DecryptedPath = this.DeviceBackup.Decryptor?.GetDecryptedItem( this.LocalPath, this.EncryptionKey, Path.GetExtension( this.Name ) );
                        }
                        catch( Exception e )
                        {
                            Snack.QueueMessage( "Decryption Error:  " + Name + ", " + e.Message, false );
                            BugTracker.CaptureException( e, ErrorLevel.Error );
                        }
                    }
                }
            }

            return this.DecryptedPath;
        }

        public string GetCachedPath()
        {
            if( this.EncryptionKey != null )
                return this.GetDecryptedPath();
            else return this.LocalPath;
        }

        public MemoryStream ReadToMemoryStream()
        {
            lock( this )
            {
                // An encrypted item not yet decrypted to disk is decrypted into memory; otherwise
                // the whole file on disk is read. A null decryptor yields null.
                return EncryptionKey != null && DecryptedPath == null ? DeviceBackup.Decryptor?.ReadDecryptedItemToMemoryStream( LocalPath, EncryptionKey ) : new MemoryStream( File.ReadAllBytes( DecryptedPath ?? LocalPath ) );
            }
        }

        public string CachedFilePath => this.EncryptionKey != null ? this.DecryptedPath : this.LocalPath;
    }
}
