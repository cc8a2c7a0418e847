/*
 * Represents one voicemail row from a device backup, built from a database row dictionary and
 * placed under the backup's voicemail node. Reading, writing, caching, copying, length and preview
 * type are forwarded to the backup file HomeDomain /Library/Voicemail/<ROWID>.amr, found through
 * the backup explorer. Sender, dates, duration and flags come from row columns. The contact name
 * and image come from an address-book lookup by sender number. The transcript is decoded from
 * <ROWID>.transcript, with low-confidence words blanked. Person, FSIRef, TranscriptFSIRef and
 * Transcript are computed once and then served from Cache under fixed keys.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Humanizer;
using IDeviceLibrary;
using iExplorer.Database_Parsing.Backups;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Database_Parsing.Backups.Voicemail;
using iExplorer.Tasks;
using iExplorer.Utilities;
using PhoneNumbers;

namespace iExplorer
{
    public class IEFSIVoicemailItem : FileSystemItem
    {
        private string              _filePathWithExtension;
        private IERegisterWindowDialog regDLG;

        private IEBackupFSI BackupFSI { get; }
        private Dictionary<string, object> SqlData { get; }

        public override bool IsReadOnly => true;

        public IEFSIVoicemailItem(IEBackupFSI backupRootFSI, Dictionary<string, object> dbRow)
            : base(backupRootFSI.fsi_Voicemail, FSItemType.VoicemailItem, true)
        {
            BackupFSI = backupRootFSI;
            SqlData = dbRow;
        }

        /// <summary>
        /// This text is fixed; the sender is shown through ContactName and PreviewPanelTitle2.
        /// </summary>
        public override string DisplayName => "Voicemail from";

        public override ImageSource DisplayImage => Image;

        public override byte[] ReadBytes(long dataOffset, int dataLength, bool autoclose = true)
        {
            // When no backup file is found, reads return null and writes return -1.
            return FSIRef?.ReadBytes(dataOffset, dataLength, autoclose);
        }

        public override int WriteBytes(long dataOffset, byte[] buffer, bool autoclose = true)
        {
            return FSIRef?.WriteBytes(dataOffset, buffer, autoclose) ?? -1;
        }

        public override string _CacheFile()
        {
            // Caching, copying and cached paths go straight to the referenced backup file.
            return FSIRef._CacheFile();
        }

        public override string CachedFilePath => FSIRef.CachedFilePath;

        public override FileSystemItem CopyFileNodeIntoChildren(FileSystemItem sourceFSI,
            IETransferActionType transferActionType, CancellationToken cancelToken,
            FileExistsBehavior fileExistsBehavior = FileExistsBehavior.replace, string targetFilename = null)
        {
            return FSIRef.CopyFileNodeIntoChildren(sourceFSI, transferActionType, cancelToken, fileExistsBehavior,
                targetFilename);
        }

        public override void CopyFileToPath(string path, CancellationToken cancelToken)
        {
            FSIRef.CopyFileToPath(path, cancelToken);
        }

        public override bool CachedFilePathIsLoaded => FSIRef?.CachedFilePathIsLoaded ?? false;

        public override ulong? FileLength => FSIRef?.FileLength;

        public override void WriteStream(Stream stream)
        {
        }

        public override File_System_Item.DragAndDrop.ReadableIStream OpenIStreamForRead()
        {
            // For an unregistered app, a registration dialog is shown and no stream is returned,
            // so the drag carries nothing.
            if (RegistrationManager.AppIsNotRegistered)
            {
                IERegisterWindowDialog.Show(false,"Voicemail Transfer" );
                return null;
            }
            
            // Only a file that is already cached can be dragged; this method does not start
            // caching.
            if (FSIRef?.CachedFilePath == null)
            {
                return null;
            }

            return new File_System_Item.DragAndDrop.LocalPathIStream(FSIRef.CachedFilePath);
        }

        /// <summary>
        /// Colons become dots and slashes become dashes before invalid characters are stripped, so
        /// the date separators survive. A null DateCreated adds nothing, which leaves a trailing
        /// space before ".amr".
        /// </summary>
        public override string FileNameForDragging => (ContactName + " " + DateCreated)
            .Replace(":", ".")
            .Replace("/", "-").RemoveInvalidFilenameChars() + ".amr";

        public override string PreviewPanelTitle2 => ContactName;

        public ImageSource Status
        {
            get
            {
                // The whole flags value is compared exactly, so 0x02 combined with any other bit
                // falls through to the blank icon. A new bitmap is created on every get.
                if (Flags == 0x02)
                {
                    return new BitmapImage(new Uri("pack://application:,,,/Images/Voicemail Icons/blueDot-16x16.png"));
                }
                else if (Flags == 0x4b)
                {
                    return new BitmapImage(new Uri("pack://application:,,,/Images/Voicemail Icons/trash-16x16.png"));
                }
                else return new BitmapImage(new Uri("pack://application:,,,/Images/Voicemail Icons/blank-16x16.png"));
            }
        }

        /// <summary>
        /// This uses the same exact comparison as the trash icon.
        /// </summary>
        public bool IsTrashed => Flags == 0x4b;

        public DateTime? DateCreated => GetSqlDate("date");

        /// <summary>
        /// The indexer throws if the row has no "sender" column; a non-string value gives null.
        /// </summary>
        public string SenderPhoneNumber => SqlData["sender"] as string;

        public string SenderPhoneNumberPretty => SenderPhoneNumber?.PrettifyPhoneNumber();

        /// <summary>
        /// A null callback_num gives null; any other value is converted with ToString before
        /// prettifying.
        /// </summary>
        public string CallbackPhoneNumber => (SqlData["callback_num"])?.ToString().PrettifyPhoneNumber();

        public TimeSpan Duration => TimeSpan.FromSeconds((long)SqlData.ValueOrDefault("duration"));

        public string FormattedDuration => Duration.Prettify();

        public DateTime? ExpirationDate => GetSqlDate("expiration");

        // trashed_date counts seconds since 2001 (the older reader read it so), unlike date and expiration.
        public DateTime? TrashedDate => MPUtilities.GetSqlDate2001("trashed_date", SqlData);

        private DateTime? GetSqlDate(string colName)
        {
            return MPUtilities.GetSqlDate(colName, SqlData);
        }

        public long Flags => (long)SqlData.ValueOrDefault("flags");

        public ImageSource Image
        {
            get
            {
                // Falls back to the generic user image when no contact matches or the contact has
                // no thumbnail.
                return Person?.ThumbnailImage
                       ?? new BitmapImage(new Uri("pack://application:,,,/Images/Address Book Icons/GenericUser.png"));
            }
        }

        public ABPerson Person
        {
            get
            {
                string cacheKey = "iExplorer.IEFSIVoicemailItem.Person";

                // Once stored, the lookup result is returned from the cache without searching the
                // address book again.
                if (Cache.Contains(cacheKey))
                {
                    return Cache.Retrieve<ABPerson>(cacheKey);
                }
                else
                {
                    // The contact is matched on the raw sender number, not the prettified form.
                    ABPerson person = BackupFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithAddress(SenderPhoneNumber);
                    
                    Cache.Store(cacheKey, person);

                    return person;
                }
            }
        }

        /// <summary>
        /// For example, with no matching contact and a null sender, the name is "[Unknown
        /// Contact]".
        /// </summary>
        public string ContactName => Person?.DisplayName ?? SenderPhoneNumberPretty ?? "[Unknown Contact]";

        public string BackupPath =>
            "/Backups/Backup Explorer/HomeDomain/Library/Voicemail/" + RowID + ".amr";

        public FileSystemItem FSIRef
        {
            get
            {
                string cacheKey = "iExplorer.IEFSIVoicemailItem.FSIRef";

                if (Cache.Contains(cacheKey))
                {
                    return Cache.Retrieve<FileSystemItem>(cacheKey);
                }
                else
                {
                    // The audio file is located by ROWID; ROWID 12 resolves to
                    // /Library/Voicemail/12.amr in HomeDomain.
                    FileSystemItem fsi = BackupFSI.fsi_BackupExplorer. GetBackupPathFSI("HomeDomain", $"/Library/Voicemail/{RowID}.amr");
                    Cache.Store(cacheKey, fsi);
                    return fsi;
                }
            }
        }

        public FileSystemItem TranscriptFSIRef
        {
            get
            {
                string cacheKey = "iExplorer.IEFSIVoicemailItem.TranscriptFSIRef";

                if (Cache.Contains(cacheKey))
                {
                    return Cache.Retrieve<FileSystemItem>(cacheKey);
                }
                else
                {
                    FileSystemItem fsi = BackupFSI.fsi_BackupExplorer.GetBackupPathFSI("HomeDomain", $"/Library/Voicemail/{RowID}.transcript");
                    Cache.Store(cacheKey, fsi);
                    return fsi;
                }
            }
        }

        public FSILocator Locator => new FSILocator("HomeDomain", "/Library/Voicemail/" + RowID + ".amr");

        /// <summary>
        /// The column must hold a boxed long, because the unboxing cast throws on any other type.
        /// </summary>
        public long RowID => (long)SqlData["ROWID"];

        public override IEPreviewType PreviewType => FSIRef?.PreviewType ?? IEPreviewType.Unknown;

        /// <summary>
        /// A blank filter matches every voicemail. Otherwise only the matched contact is tested, so
        /// a voicemail without a contact never matches a non-blank filter.
        /// </summary>
        public override bool MatchesFilterText(string filterText)
        {
            if (string.IsNullOrWhiteSpace(filterText))
                return true;

            return Person?.MatchesFilterText(filterText) ?? false;
        }

        public string Transcript
        {
            get
            {
                string cacheKey = "iExplorer.IEFSIVoicemailItem.Transcript";

                if (Cache.Contains(cacheKey))
                {
                    return Cache.Retrieve<string>(cacheKey);
                }
                else
                {
                    string   generatedTranscription;
                    try
                    {
                         // Any failure here, such as a missing transcript file or a read or
                         // unarchive error, is caught and the transcript becomes null.
                         TranscriptFSIRef?.CacheFile().Wait();
                         VMVoicemailTranscript transcript = Lib.KeyedUnarchiver.UnarchiveObject<VMVoicemailTranscript>(System.IO.File.ReadAllBytes(TranscriptFSIRef.CachedFilePath));

                         StringBuilder transcriptBuilder = new StringBuilder(transcript.TranscriptionString);
                         // Each segment below 0.7 confidence is overwritten with underscores of
                         // equal length, so later segment offsets stay valid. For example, "call
                         // me back" with a 0.5 segment at Location 5, Length 2 becomes "call __
                         // back".
                         transcript.Segments.Where(s => s.Confidence < 0.7)
                                   .ForEach(s =>
                                   {
                                       transcriptBuilder.Remove(s.SubstringRange.Location, s.SubstringRange.Length);
                                       transcriptBuilder.Insert(s.SubstringRange.Location, new string('_', s.SubstringRange.Length));
                                   });

                         generatedTranscription = transcriptBuilder.ToString();
                    }
                    catch
                    {
                        generatedTranscription = null;
                    }
                    
                    // A null result is cached as well, so a failed decode is not retried on later
                    // reads.
                    Cache.Store(cacheKey, generatedTranscription);

                    return generatedTranscription;
                }
            }
        }
    }
}
