/*
 * Loads call history from a device backup and arranges it into per-contact groups for display.
 * BeginParsing first makes sure the address book is parsed, because group and item names are
 * resolved through it. It then reads the older call database, and afterwards the newer one, adding
 * only rows whose date isn't already present. Each reader rebuilds the group list from the whole
 * item list, so after both run the groups cover the rows of both databases. If neither database is
 * found, both lists stay null.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Call_History
{
	// Contains the list of all Call History objects (IECallHistoryItems and IECallHistoryGroups)
	public class IECallHistoryDatabase : IEBackupParser, IEBackupParserProtocol
	{
		#region Properties
		private List<IECallHistoryGroup> _allCHGroups;
		public List<IECallHistoryGroup> CallHistoryGroups { get { return _allCHGroups; } }

		private List<IECallHistoryItem> _allCHItems;
		public List<IECallHistoryItem> CallHistoryItems { get { return _allCHItems; } }
		#endregion

		#region Constructors
		public IECallHistoryDatabase(IEBackupFSI backupRootFSI)
			: base(backupRootFSI)
		{
		}
		#endregion

		#region Parsing
		public override void BeginParsing()
		{
			_backupRootFSI.fsi_AddressBook.AddressBookDatabase.ParseIfNeeded();

			//iOS 7
			IEBackupPathFSI callHistoryFile = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("WirelessDomain", "Library/CallHistory/call_history.db");
			if (callHistoryFile != null)
			{
				parseCallHistoryBackup(callHistoryFile.LocalPath);
			}

			//iOS 8
			IEBackupPathFSI iOS8callHistoryFile = _backupRootFSI.fsi_BackupExplorer.GetBackupPathFSI("HomeDomain", "Library/CallHistoryDB/CallHistory.storedata");
			if (iOS8callHistoryFile != null)
			{
				// Needed when only the newer database exists, since otherwise the older reader is
				// what creates the list.
				if (_allCHItems == null)
					_allCHItems = new List<IECallHistoryItem>();
				parseAndAppendIOS8History(iOS8callHistoryFile.LocalPath, _allCHItems);
			}
		}

		public void parseCallHistoryBackup(String callHistoryDBPath)
		{
			// Replaces any earlier list, so this must run before the newer database is appended,
			// not after.
			_allCHItems = new List<IECallHistoryItem>();

			try
			{
				SQLiteConnection dbConnection = null; SQLiteCommand command = null; SQLiteDataReader dbReader;
				dbReader = ParserUtilities.SQLConnectCommandExecute(callHistoryDBPath, "call", ref dbConnection, ref command);

				if (dbReader != null)
				{
					while (dbReader.Read())
					{
						IECallHistoryItem chItem = new IECallHistoryItem(_backupRootFSI);
						chItem._contactAddress = ParserUtilities.ConvertSQLToString(dbReader["address"]);
						// Uses a different date helper from the newer reader; the duplicate check
						// compares dates from both, so both helpers must give the same DateTime
						// for the same call.
						chItem._date = ParserUtilities.PolishSQLDateFrom1970(dbReader["date"]);
						chItem._secondsDuration = ParserUtilities.PolishRawSQLInt(dbReader["duration"]);
						chItem._duration = TimeSpan.FromSeconds(chItem._secondsDuration);

						int flags = ParserUtilities.PolishRawSQLInt(dbReader["flags"]);
						// The type comes from the flags combined with the duration, because the
						// same flag value decodes as missed or answered depending on whether the
						// call lasted.
						chItem.SetFromOldFlags(flags, chItem._secondsDuration);

						_allCHItems.Add(chItem);
					}
				}

				dbConnection.Close();

				loadCHGroupList(_allCHItems);
			}
			catch (Exception ex)
			{
				// Any failure, including one raised while grouping, is rethrown as
				// ApplicationException carrying the full text of the original exception.
				throw new ApplicationException("Error parsing call history database.  " + ex.ToString());
			}
		}

		private void parseAndAppendIOS8History(String callHistoryDBPath, List<IECallHistoryItem> historyList)
		{
			List<IECallHistoryItem> tmpList = new List<IECallHistoryItem>();
			try
			{
				SQLiteConnection dbConnection = null; SQLiteCommand command = null; SQLiteDataReader dbReader;
				dbReader = ParserUtilities.SQLConnectCommandExecute(callHistoryDBPath, "ZCALLRECORD", ref dbConnection, ref command);

				if (dbReader != null)
				{
					while (dbReader.Read())
					{
						DateTime date = ParserUtilities.PolishSQLDate(dbReader["ZDATE"]);
						bool foundDuplicate = false;

						// A row counts as already known when any listed item has exactly the same
						// date; no other column is compared. New rows go to a separate list, so
						// they are not checked against each other.
						foreach (IECallHistoryItem item in historyList)
						{
							if (item._date == date)
							{
								foundDuplicate = true;
								break;
							}
						}

						if (!foundDuplicate)
						{
							IECallHistoryItem chItem = new IECallHistoryItem(_backupRootFSI);
							chItem._contactAddress = ParserUtilities.ConvertSQLToString(dbReader["ZADDRESS"]);
							chItem._date = date;
							chItem._secondsDuration = ParserUtilities.PolishRawSQLInt(dbReader["ZDURATION"]);
							chItem._duration = TimeSpan.FromSeconds(chItem._secondsDuration);

							int iOS8CallType = ParserUtilities.PolishRawSQLInt(dbReader["ZCALLTYPE"]);
							int faceTimeData = ParserUtilities.PolishRawSQLInt(dbReader["ZFACE_TIME_DATA"]);
							int answered = ParserUtilities.PolishRawSQLInt(dbReader["ZANSWERED"]);
							int originated = ParserUtilities.PolishRawSQLInt(dbReader["ZORIGINATED"]);
							chItem.SetFromIOS8Flags(iOS8CallType, answered, faceTimeData, originated);
							// Read through ColumnOrNull because these columns may be missing from
							// the table.
							chItem._location = ParserUtilities.ConvertSQLToString(ColumnOrNull(dbReader, "ZLOCATION"));
							chItem._service = ParserUtilities.ConvertSQLToString(ColumnOrNull(dbReader, "ZSERVICE_PROVIDER"));

							tmpList.Add(chItem);
						}
					}
				}

				dbConnection.Close();

				// The groups are built anew from both sets (the older database's rows and the new ones).
				historyList.AddRange(tmpList);
				loadCHGroupList(historyList);
			}
			catch (Exception ex)
			{
				throw new ApplicationException("Error parsing call history database.  " + ex.ToString());
			}
		}

		/// <summary>
		/// A column's value; null when the table has no such column (older databases).
		/// </summary>
		private static object ColumnOrNull(SQLiteDataReader reader, string column)
		{
			// Names are compared with ordinal, case-sensitive equality, and the first matching
			// column wins.
			for (int i = 0; i < reader.FieldCount; i++)
			{
				if (reader.GetName(i) == column)
					return reader.GetValue(i);
			}
			return null;
		}

		/// <summary>
		/// Builds groups in three passes. The All group takes every item, then items are bucketed
		/// by exact address, then the buckets are merged by their display name from CHContact, so
		/// two numbers saved under one contact become one group that keeps the address of the
		/// bucket met first. The All group's name is the (All) label, so it stays on its own.
		/// Finally each group's calls are sorted oldest first.
		/// </summary>
		private void loadCHGroupList(List<IECallHistoryItem> allCHItems)
		{
			Dictionary<String, IECallHistoryGroup> allGroups = new Dictionary<string, IECallHistoryGroup>();
			// Set up the "All" group;
			IECallHistoryGroup allGroup = new IECallHistoryGroup(_backupRootFSI);
			allGroup._groupName = IECallHistoryGroup.txtBackupsCalendarGroupAll;
			allGroup._children.AddRange(allCHItems);
			allGroup._isAllGroup = true;
			allGroups.Add(IECallHistoryGroup.txtBackupsCalendarGroupAll, allGroup);

			// Now that we have our 'All" group, let's build subgroups by their number 
			foreach (IECallHistoryItem item in allCHItems)
			{
				if (allGroups.ContainsKey(item._contactAddress))
				{
					allGroups[item._contactAddress]._children.Add(item);
				}
				else
				{
					IECallHistoryGroup newItemGroup = new IECallHistoryGroup(_backupRootFSI);
					newItemGroup._groupAddress = item._contactAddress;
					newItemGroup._children.Add(item);
					allGroups.Add(item._contactAddress, newItemGroup);
				}
			}

			// Now attempt to group these all under a common BetterAddress (i.e. AddressBook name)
			Dictionary<String, IECallHistoryGroup> namedGroups = new Dictionary<string, IECallHistoryGroup>();

			foreach (KeyValuePair<String, IECallHistoryGroup> keyValuePair in allGroups)
			{
				// Reading CHContact here runs the address book lookup and caches the name in each
				// group.
				String caller = keyValuePair.Value.CHContact;

				if (namedGroups.ContainsKey(caller))
				{
					namedGroups[caller]._children.AddRange(keyValuePair.Value._children);
				}
				else
				{
					namedGroups.Add(caller, keyValuePair.Value);
				}
			}

			_allCHGroups = new List<IECallHistoryGroup>();
			foreach (IECallHistoryGroup group in namedGroups.Values)
			{
				group._children.Sort(delegate(IECallHistoryItem p1, IECallHistoryItem p2)
				{
					return p1.CHDate.CompareTo(p2.CHDate);
				});

				_allCHGroups.Add(group);
			}
		}
		#endregion

		public override IEFileSystemItem GetActiveFSI()
		{
			return _backupRootFSI.fsi_CallHistory;
		}

		/// <summary>
		/// True because CHContact on groups and items looks names up in the address book database.
		/// </summary>
		public override bool RequiresAddressBookParsed { get { return true; } }
	}
}
