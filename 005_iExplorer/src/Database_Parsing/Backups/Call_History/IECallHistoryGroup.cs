/*
 * Represents one caller's calls, or the (All) group of every call, with a display name, a picture
 * and the date of the latest call, all worked out from its items and the address book. The name is
 * resolved once and then kept in _groupName, while the picture is looked up again on every read.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Call_History
{
	public class IECallHistoryGroup
	{
		#region Properties

		public const String txtBackupsCalendarGroupAll = "(All)";

		public ImageSource _image;
		public String _groupName;
		public bool _isAllGroup;
		public String _groupAddress;

		private IEBackupFSI _backupRootFSI;
		public List<IECallHistoryItem> _children = new List<IECallHistoryItem>();

		private DateTime? _dateOfMostRecentCall = null;
		/// <summary>
		/// Scans the children once for the latest date and caches it; later reads return the cached
		/// value even if children are added afterwards.
		/// </summary>
		public DateTime DateOfMostRecentCall
		{
			get
			{
				if (!_dateOfMostRecentCall.HasValue)
				{
					// Loop through and find the most recent entry
					foreach (IECallHistoryItem callHistoryObject in _children)
					{
						if (!_dateOfMostRecentCall.HasValue)
						{
							_dateOfMostRecentCall = callHistoryObject._date;
						}
						else if (DateTime.Compare(_dateOfMostRecentCall.Value, callHistoryObject._date) < 0)
						{
							_dateOfMostRecentCall = callHistoryObject._date;
						}
					}
				}

				return _dateOfMostRecentCall.Value;
			}
		}

		/// <summary>
		/// A null address forces the unknown label before the cached-name check, so such a group
		/// never reaches the lookup. Otherwise a name already set is returned as is, and only when
		/// none is set is the address book consulted, falling back to the formatted number.
		/// </summary>
		public String CHContact
		{
			get
			{
				if (_isAllGroup)
					return txtBackupsCalendarGroupAll;

				if (_groupAddress == null)
					_groupName = "[Unknown Contact]";

				if (_groupName != null)
				{
					if (String.IsNullOrEmpty(_groupName))
						_groupName = "[Unknown Contact]";
					return _groupName;
				}

				ABPerson abp = _backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithAddress(_groupAddress);
				if (abp != null)
				{
					_groupName = abp.Name;
				}
				else
				{
					// A contact wasn't found, or they purged their contacts on iOS7 for some reason.
					_groupName = IEBackupUtilities.formatPhoneNumber(_groupAddress);
				}

				if (String.IsNullOrEmpty(_groupName))
					_groupName = "[Unknown Contact]";

				return _groupName;
			}
		}

		public ImageSource CHImage
		{
			get
			{
				// A group with no address book match, or a match without a picture, gets the
				// bundled generic user image.
				ABPerson abperson = _backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithAddress(_groupAddress);
				if (abperson == null || abperson._image == null)
				{
					BitmapImage genericImage = new BitmapImage(new Uri("pack://application:,,,/Images/Address Book Icons/GenericUser.png"));
					return genericImage;
				}
				else
				{
					return abperson._image;
				}
			}
		}

		public int TotalNumberOfCalls
		{
			get { return _children.Count; }
		}

		public List<IECallHistoryItem> Children => _children;

		/// <summary>
		/// The contact's name or the address holds the text (any case).
		/// </summary>
		public bool MatchesFilterText(string filterText)
			=> CHContact.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0 || _groupAddress?.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0;
		#endregion

		public IECallHistoryGroup(IEBackupFSI backupRootFSI)
		{
			_backupRootFSI = backupRootFSI;
		}
	}
}
