/*
 * Reads an iOS 6 style SMS SQLite database from a backup and turns it into conversation groups
 * with messages and attachment files. Start runs the steps in a fixed order inside a status block.
 * ParseChats makes one group per chat row. AddHandlesToGroups fills the shared _handleDict and
 * participant lists, then merges groups with identical participants and records the merges in
 * _originalToMergedGroupID. AddMessagesToGroups needs both of those maps, so it must come after.
 * AddAttachments then links files to the returned messages, and each group finally splits its
 * messages.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using iExplorer.Database_Parsing.Backups.Address_Book;
using System.Data.SQLite;
using iExplorer.PListParser;
using Selmelin;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    class IESMSIOS6Parser
    {
        readonly string smsDBPath;
        readonly IEBackupFSI _backupRootFSI;
        /// <summary>
        /// Maps a handle ROWID to its id string, which is looked up as a phone number. It is null
        /// until AddHandlesToGroups runs, and AddMessagesToGroups reads it.
        /// </summary>
        Dictionary<uint, string> _handleDict;

        /// <summary>
        /// Maps the first chat ROWID of a group that was folded into another to the first chat
        /// ROWID of the group that absorbed it. Join rows that name the folded chat are redirected
        /// through this map.
        /// </summary>
        Dictionary<uint, uint> _originalToMergedGroupID = new Dictionary<uint, uint>();

        public IESMSIOS6Parser(string dbPath, IEBackupFSI buRootFSI)
        {
            this.smsDBPath = dbPath;
            this._backupRootFSI = buRootFSI;
        }

        /// <summary>
        /// Returns one group per chat row, keyed by its ROWID, or null when the table cannot be
        /// read. A repeated ROWID would make Add throw.
        /// </summary>
        Dictionary<uint, IESMSGroup> ParseChats() {
            
            SQLiteConnection sqlCon = null;
            SQLiteCommand sqlCmd = null;
            SQLiteDataReader sqlReader = ParserUtilities.SQLConnectCommandExecute(this.smsDBPath, "chat", out sqlCon, out sqlCmd);
            
            if (sqlReader == null)
                return null;

            Dictionary<uint, IESMSGroup> dict = new Dictionary<uint, IESMSGroup>();

            while (sqlReader.Read())
            {
                string c_i = ParserUtilities.ConvertSQLToString(sqlReader["chat_identifier"]);
                uint rid =  ParserUtilities.PolishRawSQLUInt(sqlReader["ROWID"]);
                IESMSGroup group = new IESMSGroup(_backupRootFSI, c_i, rid);
                dict.Add(rid, group);
            }
            
            sqlCon.Close();
            
            return dict;
        }

        /// <summary>
        /// Compares participants by handle as a set. Counts must match and every handle of g1 must
        /// be found in g2, so {A,B} and {B,A} match, and two empty groups also match.
        /// </summary>
        bool GroupsHaveSameParticipants(IESMSGroup g1, IESMSGroup g2) {
            //Needs to be the same size
            if (g1._participantHandles.Count != g2._participantHandles.Count)
                return false;

            foreach (string pid in g1._participantHandles) {
                //If the first contains a participant that the other doesn't
                if (!g2._participantHandles.Contains(pid))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Fills _handleDict and each group's participants, then collapses groups with the same
        /// participants. The result is keyed by each survivor's first chat ROWID.
        /// </summary>
        Dictionary<uint, IESMSGroup> AddHandlesToGroups(Dictionary<uint, IESMSGroup> groups)
        {
            SQLiteConnection sqlCon = null;
            SQLiteCommand sqlCmd = null;
            SQLiteDataReader sqlReader = ParserUtilities.SQLConnectCommandExecute(this.smsDBPath, "handle", out sqlCon, out sqlCmd);

            if (sqlReader == null)
                return null;

            _handleDict = new Dictionary<uint, string>();

            while (sqlReader.Read())
            {
                uint rid = ParserUtilities.PolishRawSQLUInt(sqlReader["ROWID"]);
                string id = ParserUtilities.ConvertSQLToString(sqlReader["id"]);

                // Only the first id seen for a handle ROWID is kept.
                if (!_handleDict.Keys.Contains(rid))
                    _handleDict.Add(rid, id);
            }

            sqlReader.Close();

            
            sqlReader = ParserUtilities.SQLConnectCommandExecute(this.smsDBPath, "chat_handle_join", out sqlCon, out sqlCmd);

            while (sqlReader.Read())
            {
                uint chatRowID = ParserUtilities.PolishRawSQLUInt(sqlReader["chat_id"]);
                uint handleRowID = ParserUtilities.PolishRawSQLUInt(sqlReader["handle_id"]);
                // Every handle_id in the join table must exist in _handleDict, or the lookup
                // throws.
                string phoneNumber = _handleDict[handleRowID];
                ABPerson contact = _backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithPhoneNumber(phoneNumber);
                string name = null;
                string eName = null;
                string dName = null;

                string phoneNumberFormatted = null;
                
                if (contact != null){
                    dName = contact.DisplayName;
                }
                phoneNumberFormatted = IEBackupUtilities.formatPhoneNumber(phoneNumber);

                // With a contact named Ann, name becomes "Ann" and eName becomes "Ann (" plus the
                // formatted number plus ")". Without a contact, both are the formatted number.
                if (dName == null)
                {
                    name = phoneNumberFormatted;
                    eName = phoneNumberFormatted;
                }
                else
                {
                    name = dName;
                    eName = string.Format("{0} ({1})", dName, phoneNumberFormatted);
                }
                
                // The three participant lists grow together, so one index refers to the same
                // participant in each.
                groups[chatRowID]._participantHandles.Add(phoneNumber);
                groups[chatRowID]._participantNames.Add(name);
                groups[chatRowID]._participantExtendedNames.Add(eName);
                
            }
            sqlReader.Close();

            //At this point, we get into smart group joining. Sometimes the db will have two records with the same participant, to
            //make it appear split in several views.
            //So, what we do is we iterate through the list. When we find two with the exact same participant, we add all of the chatIDs from one into the other
            //We store which ones we remove, and then we add back the ones that we didn't remove to complete our list.


            List<IESMSGroup> groupArray = groups.Values.ToList<IESMSGroup>();
            // Holds positions in groupArray. The same position can be added more than once.
            List<int> removedIndecies = new List<int>();

            //Find array indecies with the same participant
            for (int x = 0; x < groupArray.Count; x++)
            {
                IESMSGroup g1 = groupArray[x];
                // Only later positions are compared, and an already removed group can still absorb
                // others. With A, B and C alike, A takes B's and C's chat IDs and B also takes
                // C's, but only A survives.
                for (int y = x + 1; y < groupArray.Count; y++)
                {
                    IESMSGroup g2 = groupArray[y];
                    if (GroupsHaveSameParticipants(g1, g2))
                    {
                        //Add g2's chatIDs into g1. Mark g2 to be removed
                        g1._chatRowIDs.AddRange(g2._chatRowIDs);
                        removedIndecies.Add(y);

                        // The first merge recorded for a chat wins. In the example, C maps to A
                        // rather than to B.
                        if (!_originalToMergedGroupID.Keys.Contains(g2._chatRowIDs[0])){
                            _originalToMergedGroupID.Add(g2._chatRowIDs[0], g1._chatRowIDs[0]);
                        }
                    }
                }
            }


            Dictionary<uint, IESMSGroup> relevantGroups = new Dictionary<uint, IESMSGroup>();
            
            
            //We have a list of indecies that we want to skip. We add all others to the group we are going to return.
            for (int i = 0; i < groupArray.Count; i++)
            {
                // Skips removed positions, and any second group whose first chat ROWID is already
                // a key.
                if (!removedIndecies.Contains<int>(i) && !relevantGroups.Keys.Contains(groupArray[i]._chatRowIDs[0]))
                { //Don't add if already contained
                    relevantGroups.Add(groupArray[i]._chatRowIDs[0], groupArray[i]);
                }
            }

            return relevantGroups;
        }

        /// <summary>
        /// Builds all messages keyed by ROWID and attaches each to its group through
        /// chat_message_join. It returns the message map, or null when either table cannot be read.
        /// </summary>
        Dictionary<uint, IESMSMessageItem> AddMessagesToGroups(Dictionary<uint, IESMSGroup> groups)
        {
            SQLiteConnection sqlCon = null;
            SQLiteCommand sqlCmd = null;
            SQLiteDataReader sqlReader = ParserUtilities.SQLConnectCommandExecute(this.smsDBPath, "message", out sqlCon, out sqlCmd);

            if (sqlReader == null)
                return null;

            Dictionary<uint, IESMSMessageItem> messageDict = new Dictionary<uint, IESMSMessageItem>();

            while (sqlReader.Read())
            {
                IESMSMessageItem item = new IESMSMessageItem(_backupRootFSI, SMSDatabaseType.IOS6);
                item._rowID = ParserUtilities.PolishRawSQLUInt(sqlReader["ROWID"]);
                item._date = ParserUtilities.ConvertSQLToString(sqlReader["date"]);
                item._message = ParserUtilities.ConvertSQLToString(sqlReader["text"]);
                uint handleID = ParserUtilities.PolishRawSQLUInt(sqlReader["handle_id"]);
                // A handle_id of 0 leaves the contact address unset.
                if (handleID > 0)
                    item._contactAddress = _handleDict[handleID];

                item.IsIMessage = ParserUtilities.ConvertSQLToString(sqlReader["service"]) == "iMessage";
                item._useIMessageDateFormatAnyways = true; //No subject usually, and everything is relative to 2001, so let's just use the same as ios 6

                item._is_from_me = ParserUtilities.PolishSQLBool(sqlReader["is_from_me"]);
                // For outgoing messages, the account column replaces the handle address when
                // present.
                if (item._is_from_me)
                {
                    string myContact = ParserUtilities.ConvertSQLToString(sqlReader["account"]);
                    if (!string.IsNullOrEmpty(myContact))
                        item._contactAddress = myContact.Substring(2); //Cut out the default "e:" or "p:" prefix
                }
                messageDict.Add(item._rowID, item);
            }

            sqlReader.Close();

            sqlReader = ParserUtilities.SQLConnectCommandExecute(this.smsDBPath, "chat_message_join", out sqlCon, out sqlCmd);

            if (sqlReader == null)
                return null;

            while (sqlReader.Read())
            {
                uint group_id = ParserUtilities.PolishRawSQLUInt(sqlReader["chat_id"]);
                uint message_id = ParserUtilities.PolishRawSQLUInt(sqlReader["message_id"]);

                // A chat that was merged away is sent to the group that absorbed it. Without this,
                // groups[group_id] would miss the removed key.
                if (_originalToMergedGroupID.ContainsKey(group_id))
                    group_id = _originalToMergedGroupID[group_id];
                
                groups[group_id].children.Add(messageDict[message_id]);
            }
            sqlReader.Close();
            return messageDict;
        }

        /// <summary>
        /// Resolves an attachment filename to a backup file item. An absolute path or a path
        /// starting with ~ that contains /SMS/ is rewritten, so "~/Library/SMS/Attachments/x.jpg"
        /// becomes "/Library/SMS/Attachments/x.jpg". That path is looked up in MediaDomain and then
        /// HomeDomain. Any other path is treated as a file under the camera roll folder.
        /// </summary>
        IEFileSystemItem FileSystemItemWithSMSAttachmentPath(string aPath)
        {
            if (string.IsNullOrEmpty(aPath))
                return null;

            if (aPath[0] == '/' || aPath[0] == '~')
            {
                int ind = aPath.IndexOf("/SMS/");
                if (ind >= 0)
                {
                    aPath = "/Library" + aPath.Substring(ind); //Path with substituted SMS Attachment Path Prefix

                    //This is a Media path.
                    IEBackupPathFSI file = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("MediaDomain", aPath);

                    if (file == null)
                        file = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("HomeDomain", aPath); //Should be here, but check anyways

                    return file;
                }
            }
            else
            {
                //Camera Roll
                IEFileSystemItem cameraRollItem = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("CameraRollDomain", "/Media/DCIM/100APPLE/" + aPath);

                return cameraRollItem;
            }
            // Reached only for absolute paths without /SMS/.
            return null;
        }

        /// <summary>
        /// Reads attachment filenames by ROWID, then links each join row's file item to its
        /// message. Attachments whose path does not resolve are left out.
        /// </summary>
        public void AddAttachments(Dictionary<uint, IESMSMessageItem> messageDict)
        {
            SQLiteConnection sqlCon = null;
            SQLiteCommand sqlCmd = null;
            SQLiteDataReader sqlReader = ParserUtilities.SQLConnectCommandExecute(this.smsDBPath, "attachment", out sqlCon, out sqlCmd);

            if (sqlReader == null)
                return;

            Dictionary<uint, string> localPathDict = new Dictionary<uint, string>();

            while (sqlReader.Read())
            {
                uint rid = ParserUtilities.PolishRawSQLUInt(sqlReader["ROWID"]);
                string path = ParserUtilities.ConvertSQLToString(sqlReader["filename"]);

                localPathDict.Add(rid, path);
            }
            sqlReader.Close();

            sqlReader = ParserUtilities.SQLConnectCommandExecute(this.smsDBPath, "message_attachment_join", out sqlCon, out sqlCmd);

            if (sqlReader == null)
                return;

            while (sqlReader.Read())
            {
                uint message_id = ParserUtilities.PolishRawSQLUInt(sqlReader["message_id"]);
                uint attachment_id = ParserUtilities.PolishRawSQLUInt(sqlReader["attachment_id"]);
                // Every attachment_id in the join table must exist in the attachment table, and
                // every message_id must exist in messageDict.
                string fsiPath = localPathDict[attachment_id];
                IEFileSystemItem fsi = FileSystemItemWithSMSAttachmentPath(fsiPath);

                if (fsi != null)
                {
                    messageDict[message_id]._attachmentFSIs.Add(fsi);
                }
            }
            sqlReader.Close();
        }

        void SplitMessages(Dictionary<uint, IESMSGroup> groups)
        {
            // Each group does its own splitting.
            foreach (KeyValuePair<uint, IESMSGroup> pair in groups)
                pair.Value.SplitMessages();
        }

        /// <summary>
        /// Returns the merged groups, or null when the chat table cannot be read.
        /// </summary>
        public List<IESMSGroup> Start()
        {
            Dictionary<uint, IESMSGroup> msgGroups = null;

            string headerText = "Parsing iOS 6 SMS Library";

            // msgGroups is assigned inside the block and read after it, so the block must finish
            // before the null check.
            MPStatusManager.SimpleStatusBlock(headerText, () =>
            {
                Dictionary<uint, IESMSGroup> temp_msgGroups = ParseChats();

                if (temp_msgGroups != null)
                {
                    msgGroups = AddHandlesToGroups(temp_msgGroups); //Adds Handles
                    Dictionary<uint, IESMSMessageItem> messages = AddMessagesToGroups(msgGroups);
                    AddAttachments(messages);
                    SplitMessages(msgGroups);
                }
            });
                

            if (msgGroups == null)
                return null;

            return msgGroups.Values.ToList<IESMSGroup>();
        }
    }

    /// <summary>
    /// Field holder for one piece of a message, with its message ID, type, raw bytes and content
    /// location.
    /// </summary>
    class SMSMessagePiece
    {
        public uint messageID;
        public string type;
        public byte[] data;
        public string contentLoc;
    }

    /// <summary>
    /// Field holder for a chat, with its identifier, room name and participant list.
    /// </summary>
    class SMSMadridChatItem
    {
        public string chatIdentifier;
        public string roomName;
        public List<string> participants;
    }

    /// <summary>
    /// Field holder for an attachment, with its GUID, creation time, file name and MIME type.
    /// </summary>
    class SMSMadridAttachmentItem
    {
        public string attachmentGUID;
        public DateTime createdDate;
        public string fileName;
        public string mimeType;
    }
}
