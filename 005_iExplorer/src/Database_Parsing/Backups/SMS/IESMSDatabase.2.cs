/*
 * Reads a device backup's SMS database into a list of conversation groups. BeginParsing waits for
 * the address book, finds sms.db in the backup and hands it to the iOS 6 parser; only when that
 * returns no groups does the older-schema reader run. The older reader fills _smsList from the
 * message table and its pieces, then calls parseMsgGroups. parseMsgGroups loads the attachment and
 * chat tables into the shared fields, runs FindSMSAttachmentInfo on _smsList, and then builds,
 * merges and sorts the groups. GroupList holds the result of whichever path ran.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SQLite;
using System.Collections;
using iExplorer.Utilities;
using Selmelin;
using System.Windows;
using iExplorer.Directory_Parsing;
using iExplorer.Database_Parsing.Backups.Address_Book;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    /// <summary>
    /// Handles selection and parsing of SMS DB
    /// </summary>
    class IESMSDatabase : IEBackupParser, IEBackupParserProtocol
    {
        /// <summary>
        /// Filled only by the older-schema reader. It holds one entry per message row, sorted by
        /// ROWID, and FindSMSAttachmentInfo later replaces each entry that has attachments with
        /// separate text and attachment entries.
        /// </summary>
        private List<IESMSMessageItem> _smsList;
        public List<IESMSMessageItem> SMSList
        {
            get { return _smsList; }
        }

        /// <summary>
        /// Set directly by the iOS 6 parser, or rebuilt several times inside parseMsgGroups until
        /// it ends as the merged, name-sorted list. It stays null if neither path assigns it.
        /// </summary>
        private List<IESMSGroup> _groupList;
        public List<IESMSGroup> GroupList
        {
            get { return _groupList; }
        }

        /// <summary>
        /// Both lists are null until parseMsgGroups loads them. FindSMSAttachmentInfo reads
        /// _madridAttachmentList, so it must run after that load.
        /// </summary>
        private List<SMSMadridAttachmentItem> _madridAttachmentList;
        private List<SMSMadridChatItem> _madridChatList;

        /// <summary>
        /// Passes the backup root to the base class, where _backupRootFSI lives. No list is created
        /// here, so every list stays null until BeginParsing runs.
        /// </summary>
        public IESMSDatabase(IEBackupFSI backupRootFSI)
            : base(backupRootFSI)
        {
            
        }

        /// <summary>
        /// Returns true exactly when the parser hands back a non-null group list. BeginParsing
        /// treats false as the cue to try the older schema. This path never fills _smsList.
        /// </summary>
        private bool Parse_IOS6_SMS_DB(String smsDBPath)
        {
            IESMSIOS6Parser parser = new IESMSIOS6Parser(smsDBPath, _backupRootFSI);
            _groupList = parser.Start();
            return (_groupList != null);
        }

        /// <summary>
        /// Steps, in order: load all pieces, read each message row, attach its pieces, sort by
        /// ROWID, then build groups. Problems in most per-row fields are only logged and the row is
        /// still kept. Any exception that escapes the outer try makes the method return false.
        /// </summary>
        private bool Parse_IOS5_SMS_DB(String smsDBPath)
        {
            Boolean result = false;
            try
            {
                // All pieces are read once up front. Each message then scans the whole list, so
                // the work grows with messages times pieces.
                List<SMSMessagePiece> msgPieces = parseMsgPieces(smsDBPath);


                // The count is used only for the status text and the progress fraction. For
                // example, after 50 of 200 rows the progress is 50 / 200 = 0.25.
                int messageCount = iExplorer.Utilities.ParserUtilities.SQLConnectRowCountExecute(smsDBPath, "message");
                SQLiteConnection SQLconnect = null;
                SQLiteCommand SQLcommand = null;
                // The connection and command come back through the ref parameters, and the
                // connection is closed after the loop.
                SQLiteDataReader SQLreader = iExplorer.Utilities.ParserUtilities.SQLConnectCommandExecute(smsDBPath, "message", ref SQLconnect, ref SQLcommand);
                _smsList = new List<IESMSMessageItem>();

                String statusText = string.Format("Loading {0} SMS Messages...", messageCount);

                MPStatusManager.MPStatusItem item = MPStatusManager.CreateProgressItem(statusText);
                double count = 0;


                if (SQLreader != null)
                {
                    while (SQLreader.Read())
                    {
                        // Progress is set before the row is handled, so it trails by one row. With
                        // 200 rows the last value shown is 199 / 200 = 0.995, and the status item
                        // is removed after the loop.
                        item.Progress = count / messageCount;
                        IESMSMessageItem sms = new IESMSMessageItem(_backupRootFSI);

                        // A failure in these basic fields is only logged. The message is still
                        // added with whatever fields were set before the exception.
                        try
                        {
                            //basic contact info
                            sms._flags = iExplorer.Utilities.ParserUtilities.PolishRawSQLUInt(SQLreader["flags"]);
                            sms._rowID = iExplorer.Utilities.ParserUtilities.PolishRawSQLUInt(SQLreader["ROWID"]);
                            sms._date = iExplorer.Utilities.ParserUtilities.ConvertSQLToString(SQLreader["date"]);
                            sms._groupID = iExplorer.Utilities.ParserUtilities.PolishRawSQLUInt(SQLreader["group_id"]);
                            sms._message = iExplorer.Utilities.ParserUtilities.ConvertSQLToString(SQLreader["text"]);
                            sms._contactAddress = iExplorer.Utilities.ParserUtilities.ConvertSQLToString(SQLreader["address"]);
                            sms.UIFlags = iExplorer.Utilities.ParserUtilities.PolishRawSQLUInt(SQLreader["UIFlags"]);

                            // Uses the phone number of the connected device when there is one, and
                            // the backup's stored number otherwise. This value is looked up again
                            // for every row.
                            if (_backupRootFSI.Device != null)
                                sms._myPhoneNumber = _backupRootFSI.Device.CopyDeviceValue("PhoneNumber");
                            else
                                sms._myPhoneNumber = _backupRootFSI.Backup.PhoneNumber;

                            //madrid stuff
                            
                            try
                            {
                                // If any of these columns is absent or fails to convert, the catch
                                // resets all five fields to empty defaults. Databases without
                                // these columns therefore still load.
                                sms.MadridRoomName = iExplorer.Utilities.ParserUtilities.ConvertSQLToString(SQLreader["madrid_roomname"]);
                                sms.MadridFlags = iExplorer.Utilities.ParserUtilities.PolishRawSQLUInt(SQLreader["madrid_flags"]);
                                sms._madridHandle = iExplorer.Utilities.ParserUtilities.ConvertSQLToString(SQLreader["madrid_handle"]);
                                sms._madridAccount = iExplorer.Utilities.ParserUtilities.ConvertSQLToString(SQLreader["madrid_account"]);
                                sms.IsIMessage = iExplorer.Utilities.ParserUtilities.PolishSQLBool(SQLreader["is_madrid"]);
                            }
                            catch (Exception)
                            {
                                sms.MadridRoomName = null;
                                sms.MadridFlags = 0;
                                sms._madridHandle = null;
                                sms._madridAccount = null;
                                sms.IsIMessage = false;
                            }
                        }
                        catch (Exception x)
                        {
                            TorriVo.LogViewer.LogEvent("Failed reading message info" + x.ToString());
                        }

                        try
                        {
                            // The recipients blob is parsed as a plist into an ArrayList. The "as
                            // String" cast turns any entry that is not a string into null.
                            Byte[] recipBytes = iExplorer.Utilities.ParserUtilities.PolishRawSQLByte(SQLreader["recipients"]);

                            if (recipBytes != null && recipBytes.Length > 0)
                            {
                                ArrayList recipList = MPiTunesLibrary.ConvertPlistStringToDictionaryOrArray(recipBytes) as ArrayList;
                                List<String> strList = new List<string>();

                                foreach (Object recipObj in recipList)
                                {
                                    strList.Add(recipObj as String);
                                }

                                sms._recipients = strList.ToArray();
                            }
                        }
                        catch (Exception nothingSilentFail)
                        {
                            TorriVo.LogViewer.LogEvent("Error decoding SMS database: " + nothingSilentFail.ToString());
                            MessageBox.Show("iExplorer encountered an unexpected error decoding SMS database.");
                            // Unlike the other per-row handlers, a failure here abandons the whole
                            // parse. The user sees a message box and the method returns false.
                            return false;
                        }

                        try
                        {
                            // The GUIDs are stored on the message. FindSMSAttachmentInfo later
                            // matches them against the attachment_guid values read from the
                            // madrid_attachment table.
                            String[] guids = iExplorer.Utilities.ParserUtilities.ConvertSQLDataNSArrayToStringArray(SQLreader["madrid_attachmentInfo"]);

                            if (guids != null)
                            {
                                foreach (String guid in guids)
                                {
                                    sms.AddAttachmentGuid(guid);
                                }
                            }
                        }
                        catch (Exception)
                        {
                            TorriVo.LogViewer.LogEvent("Error decoding madrid attachments.");
                        }

                        // When the address column is empty, the madrid_handle column is used
                        // instead. If that read fails, the failure is only logged.
                        if (String.IsNullOrEmpty(sms._contactAddress))
                        {
                            //this is the number we want
                            try
                            {
                                sms._contactAddress = iExplorer.Utilities.ParserUtilities.ConvertSQLToString(SQLreader["madrid_handle"]);
                            }
                            catch (Exception nothing)
                            {
                                TorriVo.LogViewer.LogEvent("Failed on madrid_handle" + nothing.ToString());
                            }
                        }

                        // Pieces are matched by comparing message_id with the row's ROWID. _pieces
                        // stays null for a message with no pieces, and FindSMSAttachmentInfo
                        // checks for that null.
                        foreach (SMSMessagePiece piece in msgPieces)
                        {
                            if (piece.messageID == sms._rowID)
                            {
                                if (sms._pieces == null)
                                {
                                    sms._pieces = new List<SMSMessagePiece>();
                                }

                                sms._pieces.Add(piece);
                            }
                        }

                        count++;

                        // Every row read is added, including rows whose field reads failed.
                        _smsList.Add(sms);
                    }
                }
                else
                {
                    TorriVo.LogViewer.LogEvent("SQLreader was null");
                }

                 SQLconnect.Close();
                MPStatusManager.RemoveItem(item);
                // Sorting by ascending ROWID fixes the order that FindSMSAttachmentInfo works in.
                // Group children are added in this order, so they come out in ROWID order too.
                _smsList.Sort(delegate(IESMSMessageItem p1, IESMSMessageItem p2) { return p1._rowID.CompareTo(p2._rowID); });

                // Also fills _groupList, so the returned list is not used here.
                parseMsgGroups(smsDBPath);

                return true;
            }
            catch (Exception)
            {
                // Reached when the database cannot be read outside the per-row handlers.
                // BeginParsing ignores this result.
                result = false;
                return result;
            }
        }

        /// <summary>
        /// Waits for the address book first, because parseMadridChat turns participant phone
        /// numbers into address-book names. It then looks up sms.db under HomeDomain.
        /// </summary>
        public override void BeginParsing()
        {

           _backupRootFSI.fsi_AddressBook.AddressBookDatabase.ParseIfNeededAndWait();
            IEBackupPathFSI smsFSI = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("HomeDomain", "Library/SMS/sms.db");
            if (smsFSI != null)
            {
                String smsDBPath = smsFSI.LocalPath;
                Boolean ios6Success = false;
                // The older reader runs only when the iOS 6 parser yields no group list. Its own
                // success flag is not acted on.
                ios6Success = Parse_IOS6_SMS_DB(smsDBPath);
                if (!ios6Success)
                {
                    Boolean oldSuccess = Parse_IOS5_SMS_DB(smsDBPath);
                }

            }
            else
            {
                TorriVo.LogViewer.LogEvent("smsFSI was null");
            }
        }

        /// <summary>
        /// Links each message to attachment files in the backup, then splits every message that has
        /// one into a text entry (if it has text) plus one entry per file, all at the message's
        /// original position. Files come from two sources: the Parts folder tree, searched for
        /// messages with a JPEG piece, and madrid attachment rows matched by GUID.
        /// </summary>
        private void FindSMSAttachmentInfo()
        {
            List<IESMSMessageItem> imageMessages = new List<IESMSMessageItem>();

            List<string> attInfo = new List<string>();
            
            // Walks three folder levels under Parts (month, day, file). Each level calls
            // RefreshChildren before its Children are read, and each file's path is collected as
            // /Library/SMS/Parts/month/day/file.
            IEBackupPathFSI attFSI = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("MediaDomain", "/Library/SMS/Parts");
            if (attFSI != null)
            {
                attFSI.RefreshChildren();
                foreach (IEBackupPathFSI monthLevelFSI in attFSI.Children)
                {
                    monthLevelFSI.RefreshChildren();

                    foreach (IEBackupPathFSI dayLevelFSI in monthLevelFSI.Children)
                    {
                        dayLevelFSI.RefreshChildren();
                        foreach (IEBackupPathFSI files in dayLevelFSI.Children)
                        {
                            attInfo.Add("/Library/SMS/Parts/" + monthLevelFSI.DisplayName + "/" + dayLevelFSI.DisplayName + "/" + files.DisplayName);
                        }
                    }
                }
            }

            foreach (var msg in _smsList)
            {
                bool foundImage = false;
                if (msg._pieces != null)
                {
                    foreach (SMSMessagePiece piece in msg._pieces)
                    {
                        // Only content types that start with image/jpeg trigger the Parts scan.
                        // Other attachments are found only through the GUID path below.
                        if (piece.type.StartsWith("image/jpeg"))
                        {
                            foreach (string info in attInfo)
                            {
                                // Part files are matched to a message by a path segment starting
                                // with the row ID and a dash, and preview files are skipped. Only
                                // the first JPEG piece triggers the scan, because of the break
                                // after it, so every matching file is added once per message.
                                if (info.Contains("/" + msg._rowID.ToString() + "-") && !(info.EndsWith("preview")))
                                {
                                    foundImage = true;
                                    IEBackupPathFSI fsi = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("MediaDomain", info);
                                    if (fsi != null)
                                        msg.AttachmentFSIs.Add(fsi);
                                }
                            }

                            break;
                        }
                    }
                }
                // The GUID path checks every attachment row whose GUID is one of the message's
                // GUIDs. Rows with an empty file name are skipped.
                string[] guids = msg.AttachmentGuids;
                if (guids != null && guids.Length > 0)
                {
                    foreach (SMSMadridAttachmentItem att in _madridAttachmentList)
                    {
                        if (guids.Contains(att.attachmentGUID))
                        {
                            if (String.IsNullOrEmpty(att.fileName))
                                continue;
                            // An absolute file name keeps only the part from "/SMS/" onward,
                            // prefixed with "/Library". For example, "/x/y/SMS/a/b.jpg" becomes
                            // "/Library/SMS/a/b.jpg", which is looked up in MediaDomain first and
                            // then in HomeDomain.
                            if(att.fileName[0] =='/'){
                                String structure = att.fileName;
                                int indOfSMS = structure.IndexOf("/SMS/");
                                if (indOfSMS >= 0)
                                {
                                    structure = "/Library" + structure.Substring(indOfSMS);
                           
                                    IEBackupPathFSI pathFsi = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("MediaDomain", structure);
                                    if (pathFsi == null)
                                    {
                                        pathFsi = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("HomeDomain", structure);
                                    }
                                    if (pathFsi != null)
                                    {
                                        foundImage = true;
                                        msg.AttachmentFSIs.Add(pathFsi);
                                    }
                                }
                            }
                            else
                            {
                                // A file name without a leading slash is looked up as a file in
                                // the camera roll's 100APPLE folder.
                                IEFileSystemItem fsi = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("CameraRollDomain", "/Media/DCIM/100APPLE/" + att.fileName);
                                if (fsi != null)
                                {
                                    foundImage = true;
                                    msg.AttachmentFSIs.Add(fsi);
                                }
                            }
                        }
                    }
                }

                // Messages with found files are collected here and rewritten after this loop,
                // because _smsList cannot change while it is being enumerated.
                if (foundImage)
                {
                    imageMessages.Add(msg);
                }
            }

            foreach (IESMSMessageItem msg in imageMessages)
            {
                // The position is looked up again for each message, since earlier rewrites shift
                // the indexes of later entries. The original entry is then replaced by clones.
                int ind = _smsList.IndexOf(msg);
                if (ind > -1)
                {
                    _smsList.RemoveAt(ind);

                    //Now include the text, if there was any.
                    if (!String.IsNullOrEmpty(msg.Message))
                    {
                        // A clone made with arguments true, false and 0 takes the original's index
                        // as the text entry.
                        IESMSMessageItem newsms = msg.Clone(_backupRootFSI, true, false, 0);
                        _smsList.Insert(ind, newsms);
                    }
                    else
                    {
                        // Example: a message at index 5 with no text and two files. The index
                        // drops to 4, so the image clones land at 5 and 6; with text, they land at
                        // 6 and 7 after the text at 5.
                        ind--;
                    }

                    // Makes one clone per found file, with attindex choosing the file. Each clone
                    // has its text collapsed and an image margin of -3.
                    for (int attindex = 0; attindex < msg.AttachmentFSIs.Count; attindex++)
                    {
                        //Now the image itself.
                        IESMSMessageItem newsms = msg.Clone(_backupRootFSI, false, true, attindex);
                        newsms.TextVisibility = System.Windows.Visibility.Collapsed;
                        newsms.ImageMargin = -3;

                        //accommodate for if there previously was no text.
                        ind++;
                        // Each image clone goes right after the previous entry. When the message
                        // had no text, the index was stepped back first, so the first image
                        // takes the old index. Appending keeps the insert inside the
                        // list's bounds.
                        if (ind > _smsList.Count)
                            _smsList.Add(newsms);
                        else
                            _smsList.Insert(ind, newsms);
                    }
                }
            }
        }

        /// <summary>
        /// Reads every msg_pieces row inside a status block. Exceptions are only logged, and
        /// whatever rows were read before the failure are returned.
        /// </summary>
        private List<SMSMessagePiece> parseMsgPieces(String smsDBPath)
        {
            String statusText = "Loading SMS attachment info...";
            List<SMSMessagePiece> rtn = new List<SMSMessagePiece>();

            MPStatusManager.SimpleStatusBlock(statusText,
                delegate()
                {
                    try
                    {
                        TorriVo.LogViewer.LogEvent("Parsing message pieces");
                        SQLiteConnection SQLconnect = null;
                        SQLiteCommand SQLcommand = null;
                        SQLiteDataReader SQLreader = ParserUtilities.SQLConnectCommandExecute(smsDBPath, "msg_pieces", ref SQLconnect, ref SQLcommand);

                        if (SQLreader != null)
                        {
                            while (SQLreader.Read())
                            {
                                SMSMessagePiece newPiece = new SMSMessagePiece();
                                newPiece.messageID = ParserUtilities.PolishRawSQLUInt(SQLreader["message_id"]);
                                newPiece.contentLoc = ParserUtilities.ConvertSQLToString(SQLreader["content_loc"]);
                                newPiece.type = ParserUtilities.ConvertSQLToString(SQLreader["content_type"]);
                                newPiece.data = ParserUtilities.PolishRawSQLByte(SQLreader["data"]);
                                rtn.Add(newPiece);
                            }
                        }


                         SQLconnect.Close();
                        TorriVo.LogViewer.LogEvent("done");
                    }
                    catch (Exception e)
                    {
                        TorriVo.LogViewer.LogEvent("Error parsing pieces: " + e.ToString());
                    }
                });

            return rtn;
        }

        /// <summary>
        /// Reads attachment_guid, created_date, filename and mime_type from each madrid_attachment
        /// row. On any exception it logs and returns the rows collected so far, which may be none.
        /// </summary>
        private List<SMSMadridAttachmentItem> parseMadridAttachment(String smsDBPath)
        {
            List<SMSMadridAttachmentItem> rtn = new List<SMSMadridAttachmentItem>();
            try{
                TorriVo.LogViewer.LogEvent("Parsing Madrid Attachments");
                SQLiteConnection SQLconnect = null;
                SQLiteCommand SQLcommand = null;
                SQLiteDataReader SQLreader = ParserUtilities.SQLConnectCommandExecute(smsDBPath, "madrid_attachment", ref SQLconnect, ref SQLcommand);

                if (SQLreader != null)
                {
                    while (SQLreader.Read())
                    {
                        SMSMadridAttachmentItem newPiece = new SMSMadridAttachmentItem();
                        newPiece.attachmentGUID = ParserUtilities.ConvertSQLToString(SQLreader["attachment_guid"]);
                        newPiece.createdDate = ParserUtilities.PolishSQLDate(SQLreader["created_date"]);
                        newPiece.fileName = ParserUtilities.ConvertSQLToString(SQLreader["filename"]);
                        newPiece.mimeType = ParserUtilities.ConvertSQLToString(SQLreader["mime_type"]);
                        rtn.Add(newPiece);
                    }
                }


                 SQLconnect.Close();
                TorriVo.LogViewer.LogEvent("done");
            }
            catch (Exception e)
            {
                TorriVo.LogViewer.LogEvent("Error parsing madrid attachments: " + e.ToString());
                return rtn;
            }
            return rtn;
        }

        /// <summary>
        /// Builds one chat item per madrid_chat row. Any exception logs and ends the read for the
        /// whole table, returning the chats already collected.
        /// </summary>
        private List<SMSMadridChatItem> parseMadridChat(String smsDBPath)
        {
            List<SMSMadridChatItem> rtn = new List<SMSMadridChatItem>();
            try
            {
                TorriVo.LogViewer.LogEvent("parsing madrid chats");
                SQLiteConnection SQLconnect = null;
                SQLiteCommand SQLcommand = null;
                SQLiteDataReader SQLreader = ParserUtilities.SQLConnectCommandExecute(smsDBPath, "madrid_chat", ref SQLconnect, ref SQLcommand);

                if (SQLreader != null)
                {
                    while (SQLreader.Read())
                    {
                        SMSMadridChatItem newChat = new SMSMadridChatItem();
                        newChat.chatIdentifier = ParserUtilities.ConvertSQLToString(SQLreader["chat_identifier"]);
                        newChat.roomName = ParserUtilities.ConvertSQLToString(SQLreader["room_name"]);
                        
                        // Decode Participants
                        Byte[] participantsB = ParserUtilities.PolishRawSQLByte(SQLreader["participants"]);
                        Byte[] converted;

                        // Converts the binary plist blob of participants to XML bytes, which the
                        // next line parses into an ArrayList.
                        BinaryPlist.bplist2xml(participantsB, participantsB.Length, out converted, false);
                        ArrayList recipList = MPiTunesLibrary.ConvertPlistStringToDictionaryOrArray(converted) as ArrayList;
                        object[] recips = recipList.ToArray();
                        List<string> strList = new List<string>();
                        foreach (string recip in recips)
                        {
                            if (!String.IsNullOrEmpty(recip))
                            {
                                // If an address-book person has this phone number, their display
                                // name replaces the number; otherwise the raw value is kept. Empty
                                // entries are dropped.
                                ABPerson person = _backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(recip);
                                if (person != null)
                                {
                                    strList.Add(person.DisplayName);
                                }
                                else
                                {
                                    strList.Add(recip);
                                }
                            }
                        }
                        newChat.participants = strList;

                        rtn.Add(newChat);
                        TorriVo.LogViewer.LogEvent("done.");
                    }
                }

                SQLconnect.Close();
            }
            catch (Exception e)
            {
                TorriVo.LogViewer.LogEvent("Error parsing madrid chats: " + e.ToString());
                return rtn;
            }
            return rtn;
        }

        /// <summary>
        /// Loads the attachment and chat tables, then runs FindSMSAttachmentInfo, which needs the
        /// attachment list just loaded. After that it creates groups from group_member rows and
        /// from chats, removes duplicate IDs, assigns each message to a group, merges groups with
        /// equal names and sorts them. The result is stored in _groupList and also returned.
        /// </summary>
        private List<IESMSGroup> parseMsgGroups(String smsDBPath)
        {
            MPStatusManager.MPStatusItem item = MPStatusManager.CreateIndefiniteItem("Loading groups...");

            _madridAttachmentList = parseMadridAttachment(smsDBPath);
            _madridChatList = parseMadridChat(smsDBPath);

            FindSMSAttachmentInfo();

            _groupList = new List<IESMSGroup>();


            SQLiteConnection SQLconnect = null;
            SQLiteCommand SQLcommand = null;
            SQLiteDataReader SQLreader = ParserUtilities.SQLConnectCommandExecute(smsDBPath, "group_member", ref SQLconnect, ref SQLcommand);

            MPStatusManager.SimpleStatusBlock("Reading group list...",
                delegate()
                {
                    if (SQLreader != null)
                    {
                        while (SQLreader.Read())
                        {
                            IESMSGroup group = new IESMSGroup(_backupRootFSI);
                            // Each group_member row becomes its own group, holding that row's
                            // group_id and address.
                            group._ID = ParserUtilities.ConvertSQLToString(SQLreader["group_id"]);
                            group._contactAddress = ParserUtilities.ConvertSQLToString(SQLreader["address"]);
                            _groupList.Add(group);

                        }
                    }

                     SQLconnect.Close();
                });

            // Chat groups are appended after the group_member groups. When a chat group's ID
            // repeats an earlier one, the dictionary step keeps the earlier group.
            foreach (SMSMadridChatItem chat in _madridChatList)
            {
                IESMSGroup group = new IESMSGroup(_backupRootFSI);
                group._madridChat = chat;
                _groupList.Add(group);
            }

            // Create Dictionary for fast merging
            Dictionary<String, IESMSGroup> SMSGroupDict = new Dictionary<string, IESMSGroup>();
            // Keeps only the first group for each ID. A group_id that appears on several rows
            // survives with just the first row's address.
            foreach (IESMSGroup g in _groupList)
            {
                if (!SMSGroupDict.ContainsKey(g.ID))
                {
                    SMSGroupDict.Add(g.ID, g);
                }
            }

            MPStatusManager.SimpleStatusBlock("Assigning SMSs to groups...",
                delegate()
                {
                    //add each sms to a group
                    foreach (IESMSMessageItem sms in _smsList)
                    {
                        // A message whose GroupID matches no existing group gets a new group with
                        // that ID, so every message ends up in some group.
                        if (SMSGroupDict.ContainsKey(sms.GroupID))
                        {
                            SMSGroupDict[sms.GroupID].children.Add(sms);
                        }
                        else
                        {
                            IESMSGroup group = new IESMSGroup(_backupRootFSI);
                            group._ID = sms.GroupID;
                            group.children.Add(sms);
                            SMSGroupDict.Add(sms.GroupID, group);
                        }
                    }
                });

            
            // The merge below keeps the first group for each name in the order the dictionary's
            // values are listed. The final sort then sets the displayed order.
            _groupList = SMSGroupDict.Values.ToList();

            List<IESMSGroup> finalGroupList = new List<IESMSGroup>();

            // Merge groups that share the same name
            MPStatusManager.SimpleStatusBlock("Merging iMessage chats with standard groups...",
                delegate()
                {
                    // A group whose Name equals one already kept is folded into that first group.
                    // The combined children are re-sorted by ROWID, so children with rows 3 and 7
                    // merged with a row 5 become 3, 5, 7.
                    foreach (IESMSGroup g in _groupList)
                    {
                        var groups = finalGroupList.Where(p => p.Name == g.Name);
                        IESMSGroup[] matches = null; 
                        if(groups != null){
                            matches = groups.ToArray();
                        }

                        if (matches != null && matches.Length > 0)
                        {
                            IESMSGroup match = matches[0];
                            match.children.AddRange(g.children);
                            match.children.Sort(delegate(IESMSMessageItem p1, IESMSMessageItem p2) { return p1._rowID.CompareTo(p2._rowID); });
                        }
                        else
                        {
                            finalGroupList.Add(g);
                        }
                    }
                });

            MPStatusManager.SimpleStatusBlock("Sorting SMS groups...",
                delegate()
                {
                    // Sorts by name with string.CompareTo, which compares using the current
                    // culture. The split below then moves names that start with a letter to the
                    // front, each part keeping its sorted order: "42", "Ann", "Bob" becomes "Ann",
                    // "Bob", "42". Empty names go to the end.
                    finalGroupList.Sort(delegate(IESMSGroup p1, IESMSGroup p2) { return p1.Name.CompareTo(p2.Name); });

                    //Names starting with a letter come first.
                    List<IESMSGroup> end = new List<IESMSGroup>();
                    List<IESMSGroup> beginning = new List<IESMSGroup>();

                    foreach (IESMSGroup element in finalGroupList)
                    {
                        if (element.Name.Length > 0 && Char.IsLetter(element.Name[0]))
                        {
                            beginning.Add(element);
                        }
                        else
                        {
                            end.Add(element);
                        }
                    }

                    beginning.AddRange(end);
                    _groupList = beginning;
                });

            MPStatusManager.RemoveItem(item);

            return _groupList;
        }

        /// <summary>
        /// Returns the SMS node under the backup root as the item this parser stands for.
        /// </summary>
        public override IEFileSystemItem GetActiveFSI()
        {
            return _backupRootFSI.fsi_SMS;
        }

        /// <summary>
        /// Returns true, since chat participants are looked up in the address book. BeginParsing
        /// also waits for that parse itself.
        /// </summary>
        public override bool RequiresAddressBookParsed
        {
            get { return true; }
        }
    }
}
