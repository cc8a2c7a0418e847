/*
 * Represents one device backup as a tree node whose fixed children are the backup's content views:
 * raw file explorer, contacts, messages, browser, calendar, notes, call history, voicemail and
 * voice memos. Each constructor first resolves the backup record and device ID, then builds every
 * child, then fills the child collection through the main-window invoke helper. Whether voicemail
 * is listed, and in the path-based constructor also call history, depends on the device or backup
 * having a phone. Lazy getters cache the device ID, the owner's phone number and the owner's
 * contact name, and file lookups turn backup nodes into cached local paths. A static dictionary
 * keeps entered passwords by backup folder for the whole process, and selecting the node may
 * prompt to create or refresh the backup.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

using System.Windows;
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Backup_Management.Encryption;
using iExplorer.File_System_Item.Backups.Voice_Memos;
using iExplorer.Utilities;
using IDeviceLibrary;

using Selmelin;

using LOG = iExplorer.IEDebugLog;

namespace iExplorer
{
	public class IEBackupFSI : IEFileSystemItem
	{
		/// <summary>
		/// Child for Backup Explorer
		/// </summary>
		public readonly IEBackupExplorerFSI fsi_BackupExplorer;
		
		/// <summary>
		/// Child for AddressBook
		/// </summary>
		public readonly IEFSIAddressBookRoot fsi_AddressBook;
		
		/// <summary>
		/// Child for SMS
		/// </summary>
		public readonly IEFSISMSRoot fsi_SMS;
		
		/// <summary>
		/// Child for Safari
		/// </summary>
		public readonly IEFSISafariRoot fsi_Safari;
		
		/// <summary>
		/// Child for Call History
		/// </summary>
		public readonly IEFSICallHistoryRoot fsi_CallHistory;
		
		/// <summary>
		/// Child for Calendar
		/// </summary>
		public readonly IEFSICalendarRoot fsi_Calendar;
		
		/// <summary>
		/// Child for Voicemail
		/// </summary>
		public readonly IEFSIVoicemailRoot fsi_Voicemail;

		/// <summary>
		/// Child for Notes
		/// </summary>
		public readonly IEFSINotesRoot fsi_Notes;

		/// <summary>
		/// Child for Voice Memos
		/// </summary>
		public readonly IEFSIVoiceMemosRoot fsi_VoiceMemos;

		/// <summary>
		/// Cached device identifier; while null, UniqueDeviceID recomputes it from the live device
		/// or the backup on the next read.
		/// </summary>
		private string _deviceID;
		/// <summary>
		/// The backup record that every child and lookup reads through; the Backup setter replaces
		/// it and resets the derived fields.
		/// </summary>
		private MPDeviceBackup _backup;

		/// <summary>
		/// Stores the full backup path in case it is a local backup
		/// </summary>
		private string _backupFullPath;

		/// <summary>
		/// The load state for this backup's backup explorer
		/// </summary>
		private BackupLoadState _backupLoadState;

		/// <summary>
		/// Filled lazily by MeNumber; it stays null and is retried on every read while neither the
		/// backup nor the device yields a number.
		/// </summary>
		private string _meNumber;

		/// <summary>
		/// Filled lazily by MeName from the contacts database; it is retried while no matching
		/// contact is found.
		/// </summary>
		private string _meName;

		public IEBackupFSI(IEDeviceRootFSI parent)
			: base(parent, FSItemType.DeviceBackupRoot, null, "Backups", true)
		{
			// Marked Loading before any child exists, so code that checks the status does not
			// treat the still-empty collection as a finished load.
			this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;

			this._deviceID = parent.Device.deviceID;
			// Looks the backup up by the connected device's ID, whereas the other constructor goes
			// by a folder path.
			this._backup = MPDeviceBackup.GetBackup(this._deviceID);

			// Every child is built before the collection is filled, because these readonly fields
			// can only be set here and the invoke delegate reads them.
			this.fsi_BackupExplorer = new IELocalBackupExplorerFSI(this);
			this.fsi_AddressBook = new IEFSIAddressBookRoot(this);
			this.fsi_SMS = new IEFSISMSRoot(this);
			this.fsi_Safari = new IEFSISafariRoot(this);
			this.fsi_Calendar = new IEFSICalendarRoot(this);
			this.fsi_Notes = new IEFSINotesRoot(this);

			this.fsi_CallHistory = new IEFSICallHistoryRoot(this);
			this.fsi_Voicemail = new IEFSIVoicemailRoot(this);
			this.fsi_VoiceMemos = new IEFSIVoiceMemosRoot(this);

			//
			// Available child FSIs for Backups.
			//
			lock (this._children)
			{
				// The collection is rebuilt as a new bag inside the main-window invoke helper, and
				// RefreshNavbarChildren at its end makes the navbar show the new set.
				IEMainWindow.InvokeOnActiveOrNow(true, delegate
				{
					this._children = new ConcurrentBag<IEFileSystemItem>();
					this._children.Add(this.fsi_BackupExplorer);
					this._children.Add(this.fsi_AddressBook);
					this._children.Add(this.fsi_SMS);

					// Phone capability comes from the live device when this item sits under one;
					// when that gives no phone, the backup's own phone flag counts only if the
					// parent is a local-backup root.
					bool hasPhone = false;
					IEDeviceRootFSI deviceRootFSI = this.GetDeviceRootFSI();

					if (deviceRootFSI != null && deviceRootFSI.Device.DeviceHasPhone)
					{
						hasPhone = true;
					}
					else if (parent.FSIType == FSItemType.LocalBackupRoot && this._backup.IsPhoneType)
					{
						hasPhone = true;
					}

					if (hasPhone)
					{
						this._children.Add(this.fsi_Voicemail);
					}

					// In this constructor call history is listed whether or not there is a phone;
					// only voicemail depends on hasPhone.
					this._children.Add(this.fsi_CallHistory);
					this._children.Add(this.fsi_Safari);
					this._children.Add(this.fsi_Calendar);
					this._children.Add(this.fsi_Notes);
					this._children.Add(this.fsi_VoiceMemos);

					this.RefreshNavbarChildren();
				});
			}

			// Set only after the invoke helper returns.
			this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
		}

		/// <summary>
		/// Constructor given a local backup FSI
		/// </summary>
		/// <param name="localBUParent"></param>
		/// <param name="fullDBPath"></param>
		public IEBackupFSI(IEBackupAccessFSI localBUParent, string fullDBPath)
			: base(localBUParent, FSItemType.DeviceBackupRoot, null, "Backups", true)
		{
			this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;

			// Kept so BackupFullPath can report where this backup lives on disk; the device
			// constructor leaves it null.
			this._backupFullPath = fullDBPath;
			this._backup = MPDeviceBackup.GetBackupWithPath(fullDBPath);
			// The device ID is derived from the path, so no device needs to be attached.
			this._deviceID = MPDeviceBackup.DeviceIDFromFullPath(fullDBPath);

			// The display name comes from the backup, replacing the fixed "Backups" passed to the
			// base constructor.
			this._displayName = this._backup.ShortDisplayName;

			this.fsi_BackupExplorer = new IELocalBackupExplorerFSI(this);
			this.fsi_AddressBook = new IEFSIAddressBookRoot(this);
			this.fsi_SMS = new IEFSISMSRoot(this);
			this.fsi_Safari = new IEFSISafariRoot(this);
			this.fsi_Calendar = new IEFSICalendarRoot(this);
			this.fsi_Notes = new IEFSINotesRoot(this);

			this.fsi_CallHistory = new IEFSICallHistoryRoot(this);
			this.fsi_Voicemail = new IEFSIVoicemailRoot(this);
			this.fsi_VoiceMemos = new IEFSIVoiceMemosRoot(this);

			//
			// Available child FSIs for Backups.
			//
			lock (this._children)
			{
				IEMainWindow.InvokeOnActiveOrNow(true, delegate
				{
					this._children = new ConcurrentBag<IEFileSystemItem>();
					this._children.Add(this.fsi_BackupExplorer);
					this._children.Add(this.fsi_AddressBook);
					this._children.Add(this.fsi_SMS);

					bool hasPhone = false;
					IEDeviceRootFSI deviceRootFSI = this.GetDeviceRootFSI();

					if (deviceRootFSI != null && deviceRootFSI.Device.DeviceHasPhone)
					{
						hasPhone = true;
					}
					else if (localBUParent.FSIType == FSItemType.LocalBackupRoot && this._backup.IsPhoneType)
					{
						hasPhone = true;
					}

					// Here voicemail and call history both depend on hasPhone, unlike the device
					// constructor.
					if (hasPhone)
					{
						this._children.Add(this.fsi_Voicemail);
						this._children.Add(this.fsi_CallHistory);
					}

					this._children.Add(this.fsi_Safari);
					this._children.Add(this.fsi_Calendar);
					this._children.Add(this.fsi_Notes);
					this._children.Add(this.fsi_VoiceMemos);

					this.RefreshNavbarChildren();
				});
			}

			this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;
		}

		//PROPERTIES

		public override string MountedRelativePath
		{
			get
			{
				return "iTunes Device Backup";
			}
		}

		public override IEnumerable<IEFileSystemItem> MountedChildren
		{
			get
			{
				// When the backup is mounted, only the raw explorer child is exposed; the content
				// views are not.
				return new List<IEFileSystemItem> { this.fsi_BackupExplorer };
			}
		}
		public override IENavbarIconType NavbarIcon
		{
			get { return IENavbarIconType.Backup; }
		}

		public MPDeviceBackup Backup
		{
			get { return this._backup; }
			// Replacing the backup clears the cached device ID so that UniqueDeviceID recomputes
			// it. It also takes the full path from the new backup's Location, which is null when
			// the value is null, and then raises change notification.
			protected set
			{
				this._backup = value;
				this._deviceID = null;
				this._backupFullPath = value?.Location;
				OnPropertyChanged();
			}
		}

		public override bool IsReadOnly => true;

		public MobileDevice Device
		{
			get
			{
				// Returns a device only when the direct parent is a device root. Under a
				// local-backup parent it is null, and the lazy getters then fall back on backup
				// data.
				if (this.ParentNode.FSIType == FSItemType.Device)
				{
					IEDeviceRootFSI deviceRootFSI = (IEDeviceRootFSI)this.ParentNode;
					return deviceRootFSI.Device;
				}
				return null;
			}
		}

		public string UniqueDeviceID
		{
			get 
			{
				// Resolved once, from the live device when there is one and otherwise from the
				// backup record; after Backup is set, the next read repeats this.
				if (this._deviceID == null)
				{
					//Get deviceID from the device
					if (Device != null)
					{
						this._deviceID = this.Device.deviceID;
					}
					else
					{
						this._deviceID = this._backup.DeviceID;
					}
				}
				return this._deviceID;
			}
		}

		public string BackupFullPath
		{
			get
			{
				return this._backupFullPath;
			}
		}

		public BackupLoadState BackupExplorerLoadState
		{
			get { return this._backupLoadState; }
		}
		/// <summary>
		/// Calls the child backup explorer's RefreshChildren() method
		/// </summary>
		public override void RefreshChildren()
		{
			// The explorer child is refreshed first, then the base refresh runs for this item.
			fsi_BackupExplorer.RefreshChildren();
			base.RefreshChildren();
		}

		/// <summary>
		/// The refresh date reported is the explorer child's, not this item's.
		/// </summary>
		public override DateTime? LastRefreshChildrenDate { get { return fsi_BackupExplorer.LastRefreshChildrenDate; } }
		
		public string MeNumber
		{
			get
			{
				// Sources are tried in order: the number stored in the backup, then the live
				// device's value. Once a number is cached, neither source is consulted again.
				if (this._meNumber == null && this._backup != null)
				{
					this._meNumber = this._backup.PhoneNumber;

					if (this._meNumber == null && Device != null)
					{
						this._meNumber = Device.CopyDeviceValue("PhoneNumber");
					}
				}
				return this._meNumber; 
			}
		}
		public string MeName
		{
			get
			{
				// Needs MeNumber. The name is the display name of the contact whose address
				// matches that number, and it stays null when no contact matches.
				if (this._meName == null && this.fsi_AddressBook != null)
				{
					string me = this.MeNumber;

					if (me != null)
					{
						ABPerson abPerson = this.fsi_AddressBook.AddressBookDatabase.abPersonWithAddress(me);

						if (abPerson != null)
						{
							this._meName = abPerson.DisplayName;
						}
					}
				}
				return this._meName;
			}
		}

		/// <summary>
		/// Runs only for an unparsed backup. It offers to refresh an existing backup only when a
		/// device is connected, offers to create one when none exists, and in silent mode always
		/// answers No.
		/// </summary>
		/// <summary>
		/// The address book person of the backup's own phone number.
		/// </summary>
		public ABPerson MePerson
		{
			get
			{
				// Unlike MeName this is not cached: each read queries the contacts database again
				// and returns null when any link in the chain is missing.
				string me = this.MeNumber;
				return me == null ? null : this.fsi_AddressBook?.AddressBookDatabase?.abPersonWithAddress(me);
			}
		}

		/// <summary>
		/// The path on this computer of a file of the backup (decrypted first when the backup is
		/// encrypted); null when the backup has no such file.
		/// </summary>
		public string GetCachedBackupFile(string domain, string path)
		{
			// Folders and unknown paths give null, and so does a node whose cached path is not an
			// existing file on disk.
			var node = this.Backup?.FindNode(domain, path);
			if (node == null || node.IsFolder)
				return null;
			string cachedPath = node.GetCachedPath();
			return cachedPath != null && System.IO.File.Exists(cachedPath) ? cachedPath : null;
		}

		public string GetCachedBackupFile(FSILocator locator)
		{
			return locator == null ? null : GetCachedBackupFile(locator.Domain, locator.Path);
		}

		/// <summary>
		/// The local path of each backup file named (null for one the backup lacks).
		/// </summary>
		public Dictionary<FSILocator, string> MakeLocalPathsForBackupItems(IEnumerable<FSILocator> locators)
		{
			var paths = new Dictionary<FSILocator, string>();
			// A null sequence yields an empty dictionary. Null locators are skipped, and a locator
			// already present keeps its first result, so each file is resolved once.
			foreach (var locator in locators ?? Enumerable.Empty<FSILocator>())
			{
				if (locator != null && !paths.ContainsKey(locator))
					paths[locator] = GetCachedBackupFile(locator);
			}
			return paths;
		}

		/// <summary>
		/// Backup passwords the user entered, kept by backup folder name while the program runs.
		/// </summary>
		private static readonly ConcurrentDictionary<string, BackupDecryptor.PasswordWithKey> _savedPasswordsWithKeys = new ConcurrentDictionary<string, BackupDecryptor.PasswordWithKey>();

		public static BackupDecryptor.PasswordWithKey GetSavedPasswordWithKey(string backupFolderName)
		{
			BackupDecryptor.PasswordWithKey passPair;
			// A null folder name, or one that was never saved, gives null.
			return backupFolderName != null && _savedPasswordsWithKeys.TryGetValue(backupFolderName, out passPair) ? passPair : null;
		}

		public static void SetSavedPasswordWithKey(BackupDecryptor.PasswordWithKey passPair, string backupFolderName)
		{
			// A null name is ignored. A null pair removes the saved entry; any other pair is added
			// or overwrites the existing one.
			if (backupFolderName == null) return;
			if (passPair == null)
				_savedPasswordsWithKeys.TryRemove(backupFolderName, out passPair);
			else
				_savedPasswordsWithKeys[backupFolderName] = passPair;
		}

		public void HandleBackupRootFSISelected()
		{
			var backup = this.Backup;

			bool doBackupThisDevice = false;

			// Once the backup is parsed nothing happens; otherwise the on-disk backup state
			// decides which prompt, if any, is shown.
			if (!backup.IsParsed)
			{
				MPDeviceBackup.DeviceBackupState deviceBackupState = backup.DoesiTunesBackupExist();

				if (deviceBackupState == MPDeviceBackup.DeviceBackupState.ExistsNotEncrypted || deviceBackupState == MPDeviceBackup.DeviceBackupState.ExistsEncrypted)
				{
					var result = MessageBoxResult.None;

					// For an existing backup, silent mode or the lack of a live device means No,
					// since a refresh needs the device; only otherwise is the user asked.
					if (App.IsSilentMode)
					{
						result = MessageBoxResult.No;
					}
					else if (Device == null)
					{
						result = MessageBoxResult.No;
					}
					else
					{
						result = System.Windows.MessageBox.Show("Would you like to refresh this backup from the connected device?  (Please do not disconnect the device while backing up.)", "Loading Data", MessageBoxButton.YesNo);
					}

					doBackupThisDevice = (result == MessageBoxResult.Yes);
				}
				else if (deviceBackupState == MPDeviceBackup.DeviceBackupState.NoneOrICloud)
				{
					// When no backup exists on disk, the user is asked to create one unless silent
					// mode forces No.
					MessageBoxResult result = MessageBoxResult.None;

					if (App.IsSilentMode)
					{
						result = MessageBoxResult.No;
					}
					else
					{
						result = System.Windows.MessageBox.Show("There is no backup data on the computer for this device.  Backing up this device may takes several minutes.  Would you like to back up this device's data now?", "Loading Data", MessageBoxButton.YesNo);
					}

					doBackupThisDevice = (result == MessageBoxResult.Yes);
				}
				else
				{
					// Any other state gets the explanatory message, and no backup is made.
					ShowMessageForUnreadableBackup(deviceBackupState);
				}

				if (doBackupThisDevice)
				{
					// The new backup is placed under the roaming application-data folder, then
					// created and parsed asynchronously with the explorer child passed along.
					string basePath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
					basePath = System.IO.Path.Combine(basePath, "Apple Computer\\MobileSync\\Backup");

					backup.BackupAndParseAsync(basePath, this.fsi_BackupExplorer);
				}
			}
		}

		public static void ShowMessageForUnreadableBackup(MPDeviceBackup.DeviceBackupState backupState)
		{
			MessageBoxResult result = MessageBoxResult.None;

			// Silent mode answers No, so no dialog is shown and no page opens.
			if (App.IsSilentMode)
			{
				result = MessageBoxResult.No;
			}
			else
			{
				string message;
				string caption;

				// Only the old-format encrypted state gets its own caption and message; every
				// other state passed in is reported as damaged.
				if (backupState == MPDeviceBackup.DeviceBackupState.Encrypted_iOS3)
				{
					caption = "Encrypted";
					message = "This backup is encrypted.  iExplorer can only read encrypted backups for iOS 4 and later.";
				}
				else
				{
					caption = "Damaged";
					message = "iExplorer found backup data for this device, but it appears to be damaged.";
				}

				message += " Would you like to visit the FAQ page for more information?";

				result = System.Windows.MessageBox.Show(message, caption, MessageBoxButton.YesNo);
			}

			// A Yes opens the help page with the string from utmString appended.
			if (result == MessageBoxResult.Yes)
			{
				MPUtilities.OpenWebpageURL("http://help.example/customer/portal/articles/1330071" + MPUtilities.utmString());
			}
		}

		public override string SpecialIconPath
		{
			get { return @"/iExplorer;component/Images/Custom Folder Images/Backups256.png"; }
		}

		public override IESpecialIconStatus SpecialIconStatus
		{
			get { return IESpecialIconStatus.Loaded; }
			// The setter does nothing, so the icon is always reported as Loaded.
			set { }
		}

		public override bool HandlesContextMenu_ViewInExplorer
		{
			get { return true; }
		}

		public override void Action_ViewInExplorer()
		{
			// Delegates to the explorer child, which is the item that maps onto actual backup
			// files.
			if (this.fsi_BackupExplorer != null)
			{
				this.fsi_BackupExplorer.Action_ViewInExplorer();
			}
		}
	}
}
