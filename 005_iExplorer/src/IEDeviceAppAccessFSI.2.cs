/*
 * Lists the apps installed on the connected device as child folder items, loading them once on the
 * first refresh. The loader clears the children, asks the device for its app bundles and wraps
 * each one in a path item rooted at its bundle key. It then sorts the items, adds them under the
 * children lock, marks the load done and triggers auto-mounting. While building, it records the
 * item for one particular bundle, so that FSIAwesomeFilesDocuments can later find that app's
 * Documents folder by loading its children.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;

using System.Windows;
using System.Windows.Controls;

using IDeviceLibrary;

using iExplorer.Utilities;

using Selmelin;

namespace iExplorer
{
	internal sealed class IEDeviceAppAccessFSI : IEFileSystemItem
	{
		/// <summary>
		/// Set during loading when the bundle key matches; it stays null if that app is absent.
		/// </summary>
		private IEDevicePathFSI _fsiAwesomeFilesRoot;
		/// <summary>
		/// Cached on the first successful lookup and retried while it is null.
		/// </summary>
		private IEDevicePathFSI _fsiAwesomeFilesDocs;

		internal IEDeviceAppAccessFSI(IEFileSystemItem deviceParent)
			: base(deviceParent, FSItemType.AppAccess, null, "Apps", true)
		{
		}

		public IEDeviceRootFSI DeviceRootFSI
		{
			// The cast assumes that the parent given to the constructor is a device root.
			get { return (IEDeviceRootFSI)this.ParentNode; }
		}

		public override string MountedRelativePath
		{
			get
			{
				return "Apps";
			}
		}

		public override bool HandlesContextMenu_Open
		{
			get
			{
				return true;
			}
		}

		public override bool HandlesContextMenu_AddBookmark
		{
			get
			{
				return true;
			}
		}

		public override bool HandlesContextMenu_ExportToDestination
		{
			get
			{
				return true;
			}
		}

		internal override bool IsTopMostType()
		{
			return true;
		}


		/// <summary>
		/// Loads the App Access children in a background thread.
		/// NOTE:  This method first clears all children.
		/// MUST BE THREAD SAFE.
		/// </summary>
		private void LoadChildrenThreadStart()
		{
			// All of the loading runs inside a status block that shows this message while it
			// executes.
			MPStatusManager.SimpleStatusBlock("Loading Apps...", delegate
			{
				lock (_children)
				{
					ClearChildren_ThreadSafe();
				}

				Dictionary<string, IDDeviceApplicationInfo> appsArray = this.DeviceRootFSI.Device.AppBundles();
				if (appsArray != null)
				{
					List<IEDevicePathFSI> workingAppsArray = new List<IEDevicePathFSI>();

					foreach (var kvp in appsArray)
					{
						MPStatusManager.SimpleStatusBlock(string.Format("Loading {0}...", kvp.Value.DisplayName),
							delegate
							{
								// Characters invalid in file names are stripped from the display
								// name, and an empty result falls back to the bundle key; a name
								// made only of such characters therefore shows as its key.
								string appDisplayName = MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(kvp.Value.DisplayName);

								if (appDisplayName == null || appDisplayName.Length == 0)
								{
									appDisplayName = kvp.Key;
								}

								IEDevicePathFSI ipp = new IEDevicePathFSI(
									this, new IDPathInfo(this.DeviceRootFSI.Device, "/", kvp.Key),

									appDisplayName);

								workingAppsArray.Add(ipp);

								if (kvp.Key == "com.selmelin.AwesomeFiles")
								{
									this._fsiAwesomeFilesRoot = ipp;
								}
							});
					}

					// Items are built into a local list and sorted by their own comparison before
					// any is added, so the children arrive in order in a single locked pass.
					workingAppsArray.Sort();

					lock (_children)
					{
						foreach (IEDevicePathFSI ipp in workingAppsArray)
						{
							this.AddChildNode_ThreadSafe(ipp);
						}
					}

					// The refresh date is set only when bundles were returned.
					_lastRefreshChildrenDate = DateTime.Now;
				}
				else
				{
					Console.WriteLine("No app bundles were loaded.");
				}
			});

			// Marked Loaded even when no bundles came back, so RefreshChildren will not start
			// another load.
			this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loaded;

			//force update media devices now that the children are loaded
			IEMountDevice.HandleAutoMounting();
		}

		public override void RefreshChildren()
		{
			//If the children haven't been loaded yet, call the base RefreshChildren()
			//method which kicks off the load.  Otherwise, probably do nothing because
			//App Bundles don't change.

			if (this._childrenAreLoaded == IEFSIChildrenLoadingStatus.NotLoaded)
			{
				// The status is set before loading, so a second call made during the load is
				// ignored.
				this._childrenAreLoaded = IEFSIChildrenLoadingStatus.Loading;

				this.LoadChildrenThreadStart();
			}
		}



		//
		// Properties
		//
		internal override IENavbarIconType NavbarIcon
		{
			get { return IENavbarIconType.Apps; }
		}

		public override bool IsReadOnly()
		{
			return true;
		}

		public override string SpecialIconPath
		{
			//loading 256 is fine for this small djvu
			get { return "/iExplorer;component/Images/Custom Folder Images/AppIcon.png"; }
		}

		public override IESpecialIconStatus SpecialIconStatus
		{
			get { return IESpecialIconStatus.Loaded; }
			set { }
		}

		public IEDevicePathFSI FSIAwesomeFilesRoot
		{
			get
			{
				return this._fsiAwesomeFilesRoot;
			}
		}

		public IEDevicePathFSI FSIAwesomeFilesDocuments
		{
			get
			{
				// Loads the app root's children if needed and takes the first child named
				// Documents.
				if (this._fsiAwesomeFilesDocs == null && this.FSIAwesomeFilesRoot != null)
				{
					this.FSIAwesomeFilesRoot.LoadChildrenIfNeeded();

					foreach (IEDevicePathFSI ipp in this.FSIAwesomeFilesRoot.Children)
					{
						if (ipp.DisplayName == "Documents")
						{
							this._fsiAwesomeFilesDocs = ipp;
							break;
						}
					}
				}
				return this._fsiAwesomeFilesDocs;
			}
		}
	}
}
