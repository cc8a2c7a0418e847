/*
 * Holds one call from either call database: address, date, duration and a call type set by one of
 * two decoders, SetFromOldFlags for the older table and SetFromIOS8Flags for the newer one. The
 * call type drives the row color, the status icon and the description text; Unknown is colored red
 * and gets no icon and no text. The contact name is looked up in the address book on first read
 * and then kept in _contactName.
 */
using System;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Call_History
{
	/// <summary>
	/// IECallHistoryItem holds a single call event - sent or received.
	/// </summary>
	public class IECallHistoryItem
	{
		#region Properties
		/// <summary>
		/// Starts as Unknown and stays so unless a decoder assigns another value.
		/// </summary>
		private IECallHistoryItemType _callType = IECallHistoryItemType.Unknown;

		public SolidColorBrush _callTypeColor;

		private IECallHistoryItemType callType { get { return _callType; } }
		public DateTime _date;
		public String _contactAddress;
		public TimeSpan _duration;
		public int _secondsDuration;

		public String _contactName;
		private IEBackupFSI _backupRootFSI;

		/// <summary>
		/// Red marks missed, canceled and unknown calls and black all others; the choice is also
		/// stored in _callTypeColor on each read.
		/// </summary>
		public SolidColorBrush CallTypeColor
		{
			get
			{
				switch (_callType)
				{
					case IECallHistoryItemType.Incoming:
						_callTypeColor = Brushes.Black;
						break;
					case IECallHistoryItemType.IncomingFaceTime:
						_callTypeColor = Brushes.Black;
						break;
					case IECallHistoryItemType.Outgoing:
						_callTypeColor = Brushes.Black;
						break;
					case IECallHistoryItemType.OutgoingFaceTime:
						_callTypeColor = Brushes.Black;
						break;
					case IECallHistoryItemType.Missed:
						_callTypeColor = Brushes.Red;
						break;
					case IECallHistoryItemType.Canceled:
						_callTypeColor = Brushes.Red;
						break;
					case IECallHistoryItemType.Unknown:
						_callTypeColor = Brushes.Red;
						break;
					default:
						_callTypeColor = Brushes.Black;
						break;
				}

				return _callTypeColor;
			}
		}
		#endregion

		public IECallHistoryItem(IEBackupFSI backupRootFSI)
		{
			_backupRootFSI = backupRootFSI;
		}

		/// <summary>
		/// Only answered calls can be FaceTime: an unanswered call is Canceled when outgoing and
		/// Missed otherwise. Call type codes 8 and 16 mark FaceTime, and answered and originated
		/// count as true when above zero. Example: type 16, answered 1, originated 0 gives
		/// IncomingFaceTime; the same row with answered 0 gives Missed.
		/// </summary>
		public void SetFromIOS8Flags(int iOS8CallType, int answered, int faceTimeData, int originated)
		{
			IECallHistoryItemType callType = IECallHistoryItemType.Unknown;
			bool isOutgoing = (originated > 0);
			bool wasAnswered = (answered > 0);
			bool isFaceTime = ((iOS8CallType == 8) || (iOS8CallType == 16));

			if (wasAnswered)
			{
				if (isFaceTime)
				{
					callType = isOutgoing ? IECallHistoryItemType.OutgoingFaceTime : IECallHistoryItemType.IncomingFaceTime;
				}
				else
				{
					callType = isOutgoing ? IECallHistoryItemType.Outgoing : IECallHistoryItemType.Incoming;
				}
			}
			else
			{
				callType = isOutgoing ? IECallHistoryItemType.Canceled : IECallHistoryItemType.Missed;
			}

			_callType = callType;
		}

		/// <summary>
		/// The tests run in order, so the zero-duration checks for flags 4 and 0 must come before
		/// their plain branches, which would otherwise mark those calls Incoming. Example: flags 5
		/// with duration 0 gives Canceled and with duration 42 gives Outgoing; flags 4 with
		/// duration 0 gives Missed. Any flag value not listed leaves the type Unknown.
		/// </summary>
		public void SetFromOldFlags(int flags, int duration)
		{
			IECallHistoryItemType callType = IECallHistoryItemType.Unknown;

			if (flags == 4 && duration == 0)
			{
				callType = IECallHistoryItemType.Missed;
			}
			else if (flags == 0 && duration == 0)
			{
				callType = IECallHistoryItemType.Missed;
			}
			else if (flags == 4)
			{
				callType = IECallHistoryItemType.Incoming;
			}
			else if (flags == 5)
			{
				if (duration == 0)
				{
					callType = IECallHistoryItemType.Canceled;
				}
				else
				{
					callType = IECallHistoryItemType.Outgoing;
				}
			}
			else if (flags == 0)
			{
				callType = IECallHistoryItemType.Incoming;
			}
			else if (flags == 9)
			{
				if (duration == 0)
				{
					callType = IECallHistoryItemType.Canceled;
				}
				else
				{
					callType = IECallHistoryItemType.Outgoing;
				}
			}
			else if (flags == 20)
			{
				callType = IECallHistoryItemType.IncomingFaceTime;
			}
			else if (flags == 21)
			{
				callType = IECallHistoryItemType.OutgoingFaceTime;
			}
			else if (flags == 16)
			{
				callType = IECallHistoryItemType.IncomingFaceTime;
			}
			else if (flags == 17)
			{
				callType = IECallHistoryItemType.OutgoingFaceTime;
			}

			_callType = callType;
		}

		public DateTime CHDate { get { return _date; } }

		public String _location;
		public String _service;

		/// <summary>
		/// The raw number or address of the call (as the database holds it).
		/// </summary>
		public String Address { get { return _contactAddress; } }

		/// <summary>
		/// Always has a value; the nullable type only wraps _date.
		/// </summary>
		public DateTime? Date { get { return _date; } }

		/// <summary>
		/// Where the number is from (ZLOCATION); null for the older database.
		/// </summary>
		public String Location { get { return _location; } }

		/// <summary>
		/// The service the call went through (ZSERVICE_PROVIDER, e.g. com.apple.Telephony).
		/// </summary>
		public String Service { get { return _service; } }

		public TimeSpan Duration
		{
			get { return _duration; }
		}

		/// <summary>
		/// Hours are shown only when there are any. Example: 3725 seconds gives 1:02:05 and 65
		/// seconds gives 1:05. Only the Hours, Minutes and Seconds components are used, so whole
		/// days don't appear.
		/// </summary>
		public String DurationString
		{
			get
			{
				if (_duration.Hours > 0)
				{
					return _duration.Hours.ToString("0") + ":" + _duration.Minutes.ToString("00") + ":" + _duration.Seconds.ToString("00");
				}
				else
				{
					return _duration.Minutes.ToString("0") + ":" + _duration.Seconds.ToString("00");
				}
			}
		}

		/// <summary>
		/// A null address sets the unknown label first, so no lookup happens, and a cached empty
		/// name is turned into that label on read. Otherwise the first read asks the address book,
		/// falls back to the formatted number, and keeps the result for later reads.
		/// </summary>
		public String CHContact
		{
			get
			{
				if (_contactAddress == null)
					_contactName = "[Unknown Contact]";

				if (_contactName != null)
				{
					if (String.IsNullOrEmpty(_contactName))
						_contactName = "[Unknown Contact]";
					return _contactName;
				}

				//Do a database lookup on the phone number, and return a contact name if we find one.
				ABPerson abp = _backupRootFSI.fsi_AddressBook.AddressBookDatabase.abPersonWithAddress(_contactAddress);
				if (abp != null)
				{
					_contactName = abp.Name;
				}
				else
				{
					// A contact wasn't found, or they purged their contacts on iOS7 for some reason.
					_contactName = IEBackupUtilities.formatPhoneNumber(_contactAddress);
				}

				return _contactName;
			}
		}

		/// <summary>
		/// A new image is built from the packed resources on each read; Canceled uses the same icon
		/// as Outgoing, and Unknown gives null.
		/// </summary>
		public ImageSource CHStatus
		{
			get
			{
				switch (callType)
				{
					case IECallHistoryItemType.Incoming:
						{
							// Incoming Call image
							BitmapImage incomingCallImage = new BitmapImage(new Uri("pack://application:,,,/Images/Call History Icons/incomingCall-16x16.png"));
							return incomingCallImage;
						}
					case IECallHistoryItemType.IncomingFaceTime:
						{
							// Incoming Facetime image
							BitmapImage incomingFacetimeImage = new BitmapImage(new Uri("pack://application:,,,/Images/Call History Icons/IncomingFacetime.png"));
							return incomingFacetimeImage;
						}
					case IECallHistoryItemType.Outgoing:
						{
							// Outgoing Call image
							BitmapImage outgoingCallImage = new BitmapImage(new Uri("pack://application:,,,/Images/Call History Icons/outgoingCall-16x16.png"));
							return outgoingCallImage;
						}
					case IECallHistoryItemType.OutgoingFaceTime:
						{
							// Outgoing Facetime image
							BitmapImage outgoingFacetimeImage = new BitmapImage(new Uri("pack://application:,,,/Images/Call History Icons/OutgoingFacetime.png"));
							return outgoingFacetimeImage;
						}
					case IECallHistoryItemType.Missed:
						{
							// Missed call image
							BitmapImage missedCallImage = new BitmapImage(new Uri("pack://application:,,,/Images/Call History Icons/missedCall-16x16.png"));
							return missedCallImage;
						}
					case IECallHistoryItemType.Canceled:
						{
							// Canceled Call image
							BitmapImage canceledImage = new BitmapImage(new Uri("pack://application:,,,/Images/Call History Icons/outgoingCall-16x16.png"));
							return canceledImage;
						}
					default:
						{
							return null;
						}
				}
			}
		}

		/// <summary>
		/// Returns null for Unknown, so callers get no text for such a call.
		/// </summary>
		public String CHTypeDescription
		{
			get
			{
				switch (callType)
				{
					case IECallHistoryItemType.Incoming: // Incoming Call
						return "Incoming";
					case IECallHistoryItemType.IncomingFaceTime:
						return "Incoming FaceTime";
					case IECallHistoryItemType.Outgoing: // Outgoing Call
						return "Outgoing";
					case IECallHistoryItemType.OutgoingFaceTime:
						return "Outgoing FaceTime";
					case IECallHistoryItemType.Missed: // Missed call
						return "Missed";
					case IECallHistoryItemType.Canceled: // Canceled Call
						return "Canceled";
					default:
						return null;
				}
			}
		}
	}
}
