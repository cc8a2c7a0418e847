/*
 * Reads the voicemail table from a device backup's voicemail.db into a list of items that a WPF
 * view can bind to. BeginParsing first makes sure the address book is parsed, then resolves the
 * database inside the backup's HomeDomain and passes its local copy to parseVoiceMailBackup, which
 * builds one IEVoicemailItem per row. Each item keeps the raw column values in public fields and
 * exposes display properties: icons chosen from the flags value, local-time dates, and a contact
 * name and picture looked up in the same backup's address book. Each item also derives the path of
 * its .amr audio file from its ROWID.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using TorriVo;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Database_Parsing.Backups.Messaging;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Voicemail
{
    class IEVoicemailDatabase : IEBackupParser, IEBackupParserProtocol
    {
        //main object containers of the parsed data
        private List<IEVoicemailItem> _voicemails;

        //public accessors
        public List<IEVoicemailItem> Voicemails
        {
            // The list is only created inside parseVoiceMailBackup, so this returns null until
            // BeginParsing has found and opened the database.
            get { return _voicemails; }
        }


        //main constructor
        public IEVoicemailDatabase(IEBackupFSI backupRootFSI) : base(backupRootFSI)
        {

        }

        //begin parsing the entire backup
        public override void BeginParsing()
        {
            //make sure to parse the address book before hand!
            _backupRootFSI.fsi_AddressBook.AddressBookDatabase.ParseIfNeeded();

            // Relative path inside HomeDomain; when GetBackupPathFSI returns null for it, nothing
            // is parsed and Voicemails stays null.
            string voicemailDBPath = "Library/Voicemail/voicemail.db";

            //full path
            IEBackupPathFSI fsiVoicemail = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("HomeDomain",voicemailDBPath);
            if (fsiVoicemail != null)
            {
                string fullVoicemailDBPath = fsiVoicemail.LocalPath;
                parseVoiceMailBackup(fullVoicemailDBPath);
            }
        }

        //the real legwork to parse the backup based on the path provided
        //path is to the voicemail database file
        private void parseVoiceMailBackup(string voicemailDBPath)
        {
            // A missing local file is thrown as ApplicationException before the try block, so it
            // reaches the caller of BeginParsing instead of being logged here.
            if (!File.Exists(voicemailDBPath))
            {
                throw new ApplicationException("Voicemail database was not found.");
            }

            // The list is replaced on each call, so parsing twice does not duplicate items; rows
            // read before a failure stay in it.
            _voicemails = new List<IEVoicemailItem>();

            //now we're off to the races...
            try
            {
                // Both start null and are filled by the helper through ref, so the connection can
                // be closed here after the reader is drained.
                SQLiteConnection dbConnectionVoicemail = null;
                SQLiteCommand dbCommandVoicemail = null;

                //opens the connection
                SQLiteDataReader voicemailDataReader = ParserUtilities.SQLConnectCommandExecute(voicemailDBPath,
                                                                                         "voicemail",
                                                                                         ref dbConnectionVoicemail,
                                                                                         ref dbCommandVoicemail);

                if (voicemailDataReader != null)
                {
                    while (voicemailDataReader.Read())
                    {
                        // Each item gets the backup root so it can later reach the address book
                        // and the backup explorer on its own.
                        IEVoicemailItem voicemail = new IEVoicemailItem(_backupRootFSI);

                        voicemail.ROWID = ParserUtilities.PolishRawSQLInt(voicemailDataReader["ROWID"]);
                        // The date column is read as text and parsed with Convert.ToInt64: a null
                        // string converts to 0, while non-numeric text throws, which ends the loop
                        // in the catch block with only the earlier rows kept.
                        voicemail._dateCreated = MPUtilities.ConvertSecondsFrom1970ToDateTime(Convert.ToInt64(ParserUtilities.ConvertSQLToString(voicemailDataReader["date"])));
                        // Sender and callback numbers pass through the same formatter, and
                        // ContactName and Image later look up this formatted sender number in the
                        // address book.
                        voicemail._senderPhoneNumber = IEBackupUtilities.formatPhoneNumber(ParserUtilities.ConvertSQLToString(voicemailDataReader["sender"]));
                        voicemail._callbackPhoneNumber = IEBackupUtilities.formatPhoneNumber(ParserUtilities.ConvertSQLToString(voicemailDataReader["callback_num"]));
                        // Duration may be fractional: a column value of 12.5 gives a TimeSpan of
                        // 12.5 seconds.
                        voicemail._durationInSeconds = TimeSpan.FromSeconds(ParserUtilities.PolishRawSQLDouble(voicemailDataReader["duration"]));
                        voicemail._expirationDate = ParserUtilities.PolishSQLDateFrom1970(voicemailDataReader["expiration"]);
                        // trashed_date is kept as raw text and only converted when TrashedDate is
                        // read, using a different seconds-based conversion than the creation date.
                        voicemail._dateTrashed = ParserUtilities.ConvertSQLToString(voicemailDataReader["trashed_date"]);

                        // The flags value is stored whole; Status and IsTrashed compare it for
                        // exact equality.
                        voicemail._flags = ParserUtilities.PolishRawSQLUInt(voicemailDataReader["flags"]);

                        _voicemails.Add(voicemail);
                    }//end while();
                }//end if (voicemailDataReader != null)
                dbConnectionVoicemail.Close();
            }
            catch (Exception e)
            {
                // Any exception from opening or reading is written to the console and swallowed,
                // so callers see only the items added so far.
                Console.WriteLine("Error parsing voicemail: " + e.ToString());
            }
        }//end parseVoiceMailBackup

        public override IEFileSystemItem GetActiveFSI()
        {
            // Returns the voicemail node of the same backup root passed to the constructor.
            return _backupRootFSI.fsi_Voicemail;
        }

        public override bool RequiresAddressBookParsed
        {
            // True because items resolve contact names and photos through the address book.
            get { return true; }
        }
    }

    /*************** Voicemail ***************/
    class IEVoicemailItem
    {

        //datebase reference
        public int ROWID;

        //instance members
        public DateTime _dateCreated;
        
        public string _dateTrashed;

        public string _senderPhoneNumber;

        public string _callbackPhoneNumber;

        public TimeSpan _durationInSeconds;

        public DateTime _expirationDate;

        public uint _flags;

        /// <summary>
        /// Cache for ContactName; once set, it is returned without a new address book lookup.
        /// </summary>
        public string _contactName;

        //used for tagging voicemail is now playing
        public bool _nowPlaying;

        //backed by
        private IEBackupFSI _backupRootFSI;

        //returned backup reference
        private IEFileSystemItem _fsiRef;

        //constructor
        public IEVoicemailItem(IEBackupFSI backupRootFSI)
        {
            _backupRootFSI = backupRootFSI;
        }

        public ImageSource NowPlayingImage
        {
            get
            {
                // A new BitmapImage is built on every read; the speaker icon shows only while
                // _nowPlaying is true.
                if (_nowPlaying)
                {
                    return new BitmapImage(new Uri("pack://application:,,,/Images/Voicemail Icons/speaker-16x16.png"));
                }
                else
                {
                    return new BitmapImage(new Uri("pack://application:,,,/Images/Voicemail Icons/blank-16x16.png"));
                }        
            }
        }

        //calculated property
        public ImageSource Status
        {
            get
            {
                // Exact match against the whole flags value rather than a bit test, so a value
                // with any other bits set falls through to the blank icon.
                if (Flags == 2)
                {
                    //unread vm
                    return new BitmapImage(new Uri("pack://application:,,,/Images/Voicemail Icons/blueDot-16x16.png"));
                }
                else if (Flags == 75)
                {
                    //read vm in trash
                    return new BitmapImage(new Uri("pack://application:,,,/Images/Voicemail Icons/trash-16x16.png"));
                }
                else
                {
                    //others in the folder
                    return new BitmapImage(new Uri("pack://application:,,,/Images/Voicemail Icons/blank-16x16.png"));
                }
            }
        }

        //controls hiding/showing the deleted label
        public Visibility IsTrashed
        {
            get
            {
                // Tests the same exact value as the trash icon in Status, so the label shows
                // exactly when that icon does.
                if (Flags == 75)
                {
                    //Return visible if the voicemail was trashed
                    return Visibility.Visible;
                }
                else
                {
                    //Otherwise return collapsed
                    return Visibility.Collapsed;
                }
            }
        }

        //calculated property
        public DateTime DateCreated
        {
            get
            {
                // Converts to local time on every read; _dateCreated itself is left unchanged.
                return _dateCreated.ToLocalTime();
            }
        }//end DateCreated

        //calculated property
        public string SenderPhoneNumber
        {
            get
            {
                return _senderPhoneNumber;
            }
        }//end SenderPhoneNumber

        //calculated property
        public string CallbackPhoneNumber
        {
            get
            {
                return _callbackPhoneNumber;
            }
        }//end CallbackPhoneNumber

        //calculated property
        public TimeSpan DurationInSeconds
        {
            get
            {
                return _durationInSeconds;
            }
        }//end DurationInSeconds

        //calculated property
        public String ExpirationDate
        {
            get
            {
                // Formatted with the current culture's default DateTime format.
                return _expirationDate.ToString();
            }
        }//end ExpirationDate

        //calculated property
        public String TrashedDate
        {
            get
            {
                // Convert.ToInt64 turns a null string into 0 and throws FormatException for
                // non-numeric text, so a binding that reads this property can fail on such a row.
                return MPUtilities.ConvertSecondsFrom2001ToDateTime(Convert.ToInt64(_dateTrashed)).ToString();
            }
        }//end TrashedDate

        //calculated property
        public UInt32 Flags
        {
            get
            {
                return _flags;
            }
        }//end Flags

        //contact image
        public ImageSource Image
        {
            get
            {
                // Looks the sender up in the address book on every read; unlike ContactName,
                // nothing is cached.
                ABPerson matchingPerson = _backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(_senderPhoneNumber);

                if (matchingPerson == null || matchingPerson._image == null)
                {
                    //default
                    return new BitmapImage(new Uri("pack://application:,,,/Images/Address Book Icons/GenericUser.png"));
                }
                else
                {
                    //if there is an image to render, return it as the image
                    return matchingPerson._image;
                }
            }
        }//end Image

        public string ContactName
        {
            get
            {
                // Returns the cached name once a lookup has run.
                if (!String.IsNullOrEmpty(_contactName))
                {
                    return _contactName;
                }

                // An empty sender returns a placeholder without caching it, so this check runs
                // again on each read.
                if (String.IsNullOrEmpty(_senderPhoneNumber))
                {
                    return "[Unknown Contact]";
                }

                ABPerson matchingPerson = _backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(_senderPhoneNumber);

                // When no contact matches, the formatted number itself is cached as the name, so
                // later reads skip the lookup.
                if (matchingPerson != null)
                {
                    _contactName = matchingPerson.DisplayName;
                }
                else
                {
                    _contactName = SenderPhoneNumber;
                }

                return _contactName;
            }
        }//end ContactName

        public string BackupPath
        {
            get
            {
                // Display path built from ROWID; for ROWID 12 it gives /Backups/Backup
                // Explorer/HomeDomain/Library/Voicemail/12.amr.
                return  String.Format("/Backups/Backup Explorer/HomeDomain/Library/Voicemail/{0}.amr", ROWID.ToString());
            }
        }
        
        public IEFileSystemItem FSIRef
        {
            get
            {
                // Resolved lazily and cached; if the lookup returns null, the field stays null and
                // the lookup repeats on the next read.
                if (_fsiRef == null) //we don't an FSI item, so get one for ourselves
                {
                    _fsiRef = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("HomeDomain", String.Format("/Library/Voicemail/{0}.amr", ROWID.ToString()));
                }

                return _fsiRef;
            }
        }

    }//end IEVoicemailItem
}
