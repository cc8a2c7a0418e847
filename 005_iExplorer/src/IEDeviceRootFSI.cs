/*
 * Represents one connected device as the root node of its navigation tree. The device is either a
 * classic iPod mounted as a drive or an iOS device reached through a MobileDevice, depending on
 * which constructor ran. The first child refresh creates the database manager and the device's
 * sections, then returns them sorted by FSITypeRank. Later refreshes return the existing children.
 * Backup lists announced by MPDeviceBackup are matched against the device UUID to fill the backup
 * node. Capacity, icon and identity properties read from the MobileDevice when there is one, and
 * otherwise from the DriveInfo.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Media.Imaging;
using Humanizer;
using iExplorer.Utilities;
using JetBrains.Annotations;
using Nito.AsyncEx;
using PhoneNumbers;

#pragma warning disable 1591

namespace iExplorer
{

	public partial class IEDeviceRootFSI : FileSystemItem
	{
		/// <summary>
		/// Set only by the MobileDevice constructor. A non-null value is what IsIOSTypeDevice
		/// tests.
		/// </summary>
		public IDeviceLibrary.MobileDevice Device { get; }
		/// <summary>
		/// Set only by the DriveInfo constructor. A non-null value is what IsClassicTypeDevice
		/// tests.
		/// </summary>
		public DriveInfo _driveInfo { get; }

		private IEDeviceDatabaseManager _databaseManager;
		public IEDeviceDatabaseManager DeviceDatabaseManager
		{
			get { return _databaseManager; }
			private set { if (Equals(_databaseManager, value)) return; _databaseManager = value; OnPropertyChanged(); }
		}


		private FileSystemItem _applications;
		/// <summary>
		/// This is the device's media filesystem: the AFC root on iOS, or the drive root on a
		/// classic iPod. Setting it also notifies FSIDocuments, because Documents is looked up
		/// under this node.
		/// </summary>
		public FileSystemItem FSIMedia
		{
			get { return _applications; }
			private set
			{
				if (Equals(_applications, value))
					return;

				_applications = value;
				OnPropertyChanged(nameof(FSIDocuments));
				OnPropertyChanged();
			}
		}

		private IEFSIMediaRoot _mediaLibrary;
		public IEFSIMediaRoot FSIMediaLibrary
		{
			get { return _mediaLibrary; }
			private set { if (Equals(_mediaLibrary, value)) return; _mediaLibrary = value; OnPropertyChanged(); }
		}


		private IEFSIBookmarksRoot _bookmarks;
		public IEFSIBookmarksRoot FSIBookmarks
		{
			get { return _bookmarks; }
			private set { if (Equals(_bookmarks, value)) return; _bookmarks = value; OnPropertyChanged(); }
		}

		private IEBackupFSI _backup;
		public IEBackupFSI FSIBackup
		{
			get { return _backup; }
			private set
			{
				if (Equals(_backup, value))
					return;

				_backup = value;
				OnPropertyChanged(nameof(BackupRootFSI));
				OnPropertyChanged();
			}
		}


		private IEDeviceAppAccessFSI _appAccess;
		public IEDeviceAppAccessFSI FSIApps
		{
			get { return _appAccess; }
			private set { if (Equals(_appAccess, value)) return; _appAccess = value; OnPropertyChanged(); }
		}

		private IEFSIPhotosRoot _fsiPhotosRoot;
		public IEFSIPhotosRoot FSIPhotosRoot
		{
			get { return _fsiPhotosRoot; }
			private set { if (Equals(_fsiPhotosRoot, value)) return; _fsiPhotosRoot = value; OnPropertyChanged(); }
		}

		private IEBooksAccessFSI _bookAccess;
		public IEBooksAccessFSI FSIBooks
		{
			get { return _bookAccess; }
			private set { if (Equals(_bookAccess, value)) return; _bookAccess = value; OnPropertyChanged(); }
		}


		private FileSystemItem _fsiJailbreakRoot;
		public FileSystemItem FSIJailbreakRoot
		{
			get { return _fsiJailbreakRoot; }
			private set
			{
				if (Equals(_fsiJailbreakRoot, value))
					return;

				_fsiJailbreakRoot = value;

				// IsAFC2Available is derived from this field, so it is notified together with it.
				OnPropertyChanged(nameof(IsAFC2Available));
				OnPropertyChanged();
			}
		}


		private IEDevicePathFSI _documents;
		/// <summary>
		/// This private property notifies FSIDocuments because the public getter returns the value
		/// stored here.
		/// </summary>
		private IEDevicePathFSI _fsiDocuments
		{
			get { return _documents; }
			set {
				if (Equals(_documents, value))
					return;

				_documents = value;
				OnPropertyChanged(nameof(FSIDocuments));
				OnPropertyChanged();
			}
		}


		public AsyncContextThread asyncContextThread = new AsyncContextThread();

		/// <summary>
		/// The drive-based constructor passes the drive root path and the fixed name "iPod
		/// Classic", and leaves Device null. Root's NavbarChildren is notified so the navigation
		/// bar shows the new device.
		/// </summary>
		public IEDeviceRootFSI([NotNull] DriveInfo di) : base(Root, FSItemType.Device, di.RootDirectory.FullName, "iPod Classic", true)
		{
			_driveInfo = di;
			Root.OnPropertyChanged(nameof(NavbarChildren));
		}
		/// <summary>
		/// Only the iOS constructor subscribes to MPDeviceBackup.AddedBackups, so only iOS devices
		/// pick up backups.
		/// </summary>
		public IEDeviceRootFSI(FileSystemItem parentFSI, [NotNull] IDeviceLibrary.MobileDevice device) : base(parentFSI, FSItemType.Device, null, device.get_deviceName(), true)
		{
			Device = device;
			Root.OnPropertyChanged(nameof(NavbarChildren));

			MPDeviceBackup.AddedBackups += MPDeviceBackup_AddedBackups;
		}


		private void MPDeviceBackup_AddedBackups([NotNull] List<MPDeviceBackup> backups)
		{
			// A device without a UUID, such as a classic drive, cannot be matched to a backup.
			var myID = Device?.get_deviceUUID();
			if (myID == null)
				return;

			// A backup that is already set and exists on disk is kept. Later announcements do not
			// replace it.
			if (FSIBackup?.Backup?.BackupExists == true)
				return;

			// Sorting ascending by StatusDate and taking the last item picks the newest match. Of
			// two backups with StatusDate values 1 and 2, the one with 2 wins.
			var bk = backups?.Where(b => b?.DeviceID == Device.get_deviceUUID()).OrderBy(x => x?.StatusDate).LastOrDefault();
			if (bk == null)
				return;

			((IELocalBackupFSI)FSIBackup)?.SetBackup(bk);
		}


		private bool isPopulated = false;
		internal override List<FileSystemItem> _RefreshChildren()
		{
			if (isPopulated)
				return Children.ToList();

			// The flag is set before anything is built. Refreshes after this point return the
			// current Children instead of creating a second set of sections.
			isPopulated = true;


			// The manager is created on the first refresh, not in the constructor, so it does not
			// exist before the node's children are first loaded.
			DeviceDatabaseManager = new IEDeviceDatabaseManager(this);


			// A null Device makes this false, so classic drives never get a jailbreak root.
			if (Device?.get_AFC2IsAvailable() ?? false)
				FSIJailbreakRoot = new IEDevicePathFSI(this, Device.get_ServiceAFC2().GetDeviceFile("/"), "Root");


			FileSystemItem applications;
			// A classic drive is browsed as a local folder at its drive root, and an iOS device
			// through the AFC root.
			if (!IsIOSTypeDevice)
				applications = new IELocalFSI(this, _driveInfo.RootDirectory.FullName, true);
			else
				applications = new IEDevicePathFSI(this, Device.get_ServiceAFC().GetDeviceFile("/"), "Media");

			FSIMedia = applications;


			FSIMediaLibrary = new IEFSIMediaRoot(this);
			FSIPhotosRoot = new IEFSIPhotosRoot(this);

			// Apps, backup, books and bookmarks are created for iOS devices only.
			if (IsIOSTypeDevice)
			{
				FSIApps = new IEDeviceAppAccessFSI(this);
				FSIBackup = new IELocalBackupFSI(this) {IsExpandedInNavbar = true};
				FSIBooks = new IEBooksAccessFSI(this);
				FSIBookmarks = new IEFSIBookmarksRoot(this);
			}




			// Sorted by FSITypeRank to fix the navbar order. The items made above do not list
			// themselves in this one: they are its children from here.
			var test = new FileSystemItem[] { FSIJailbreakRoot, FSIMedia, FSIMediaLibrary, FSIPhotosRoot, FSIApps, FSIBackup, FSIBooks, FSIBookmarks }
				.Where(x => x != null).OrderBy(x => x.FSITypeRank).ToList();

			return test;
		}


		public bool IsAFC2Available => FSIJailbreakRoot != null;

		/// <summary>
		/// A classic drive uses the bundled iPodClassic bitmap, and an iOS device supplies its own
		/// image.
		/// </summary>
		public override Bitmap SpecialIcon => !IsIOSTypeDevice ? Properties.Resources.iPodClassic : Device.get_DeviceImage();
		public BitmapSource DeviceImage
		{
			get
			{
				// The key is a fixed string, so the first bitmap converted is stored and returned
				// by every later read under that key.
				var key = "iExplorer.IEDeviceRootFSI.DeviceImage";
				BitmapSource btms;

				if (Cache.Contains(key))
					btms = Cache.Retrieve<BitmapSource>(key);
				else
				{
					btms = SpecialIcon.CreateBitmapSourceFromGdiBitmap();
					Cache.Store(key, btms);
				}

				return btms;
			}
		}
		public override IESpecialIconStatus SpecialIconStatus => IESpecialIconStatus.Loaded;

		public override IEnumerable<FileSystemItem> MountedChildren => Children.Where(x => x.IsMountable);

		public override NavbarIconType NavbarIcon
		{
			get
			{
				if (IsIOSTypeDevice)
				{
					// ProductType is lowercased and has its spaces removed before matching. For
					// example, "iPod touch" becomes "ipodtouch" and matches the iPodTouch icon.
					// Values matching none of the checks fall back to the generic iPod icon.
					var str = Device.GetDeviceValue("ProductType").ToLower().Replace(" ", "");
					if (str.Contains("ipad"))
						return NavbarIconType.iPad;
					if (str.Contains("iphone"))
						return NavbarIconType.iPhone;
					if (str.Contains("ipodtouch"))
						return NavbarIconType.iPodTouch;
					return NavbarIconType.iPod;
				}
				return NavbarIconType.iPod;
			}
		}

		public override IECenterAreaViewMode CenterAreaViewMode => IECenterAreaViewMode.DeviceOverview;


		public override bool IsReadOnly => true;
		public bool IsClassicTypeDevice => _driveInfo != null;
		public bool IsIOSTypeDevice => Device != null;
		public override bool IsMountable => true;

	    /// <summary>
	    /// This folder name prefixes every library path the database manager builds.
	    /// </summary>
	    public string ITunesControlDirectoryName => IsIOSTypeDevice ? "iTunes_Control" : "iPod_Control";


		/// <summary>
		/// Created lazily. Media's children are loaded if they were not, and "Documents" is looked up
		/// by display name and created if absent. Errors are shown as a snack and leave the result
		/// null.
		/// </summary>
		public IEDevicePathFSI FSIDocuments
		{
			get
			{
				if (_fsiDocuments != null)
					return _fsiDocuments;

				try
				{
					// Asked on the UI thread (the overview's button), the load is only started: it
					// waits on that thread.
					FSIMedia.LoadChildrenIfNeeded();

					// Matching is by exact display name. A child named "Documents" that is not an
					// IEDevicePathFSI yields null here, so a new folder is created.
					_fsiDocuments = FSIMedia.Children?.FirstOrDefault(x => x.DisplayName == "Documents") as IEDevicePathFSI;
					// The hard cast throws InvalidCastException if AddNewFolderChild returns
					// another type. The catch below handles it and the result stays null.
					if (_fsiDocuments == null)
						_fsiDocuments = (IEDevicePathFSI)FSIMedia.AddNewFolderChild("Documents", false);
				}
				catch (Exception e)
				{
					// The field stays null after an error, so the next read tries the lookup
					// again.
					Snack.QueueMessage(e);
				}

				return _fsiDocuments;
			}
		}

		public string DeviceSerialNumber => Device?.GetDeviceValue("SerialNumber");
		public string DeviceFirmwareVersion => Device?.GetDeviceValue("FirmwareVersion");
		public string DevicePhoneNumber => Device?.GetDeviceValue("PhoneNumber")?.PrettifyPhoneNumber();
		public string DeviceProductVersion => Device?.GetDeviceValue("ProductVersion");

		/// <summary>
		/// The device figure is used first, then the drive's free space, then 0 when neither is
		/// present.
		/// </summary>
		public Humanizer.Bytes.ByteSize FreeCapacity => (Device?.getFreeDeviceCapacity() ?? _driveInfo?.TotalFreeSpace ?? 0).Bytes();
		/// <summary>
		/// The ulong device value is converted to double before it is passed to Bytes().
		/// </summary>
		public Humanizer.Bytes.ByteSize TotalCapacity => ((double)(Device?.getTotalDeviceCapacity() ?? (ulong)(_driveInfo?.TotalSize ?? 0))).Bytes();
		public Humanizer.Bytes.ByteSize UsedCapacity => TotalCapacity.Subtract(FreeCapacity);
		/// <summary>
		/// This gives a ratio from 0 to 1. For example, 16 GB total with 4 GB free gives 12/16 =
		/// 0.75.
		/// </summary>
		public double PercentUsed => UsedCapacity.Bytes/TotalCapacity.Bytes;
		/// <summary>
		/// The "*" suffix yields strings such as "0.75*" and "0.25*", which have the form of WPF
		/// star sizes.
		/// </summary>
		public string PercentUsedString => PercentUsed.ToString() + "*";
		public string PercentFreeString => (1 - PercentUsed) + "*";

		/// <summary>
		/// The "#.#" format keeps at most one decimal place.
		/// </summary>
		public string TotalCapacityString => TotalCapacity.Humanize("#.#");
		public string FreeCapacityString => FreeCapacity.Humanize("#.#") + " Free";
		public string UsedCapacityString => UsedCapacity.Humanize("#.#") + " Used";

		public override IEBackupFSI BackupRootFSI => FSIBackup;
	}
}
#pragma warning restore 1591
