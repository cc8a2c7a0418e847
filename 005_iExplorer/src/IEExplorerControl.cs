using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Interop;
using System.Windows.Media;
using System.Drawing;
using ImageConverter = System.Drawing.ImageConverter;
using IEExplorerViewMode = iExplorer.Utilities.MPUtilities.IEExplorerViewMode;
using Selmelin;
using iExplorer.Actions;
// UI Specific

namespace iExplorer
{
	/// <summary>
	/// 
	/// Description: IEExplorerControl provides the content for the tab in the tab control.
	///
	/// </summary>
	public partial class IEExplorerControl : IECenterViewAreaUserControl
	{
		#region constructor
        static List<IEExplorerControl> allInstances = new List<IEExplorerControl>();

		private bool isSettingCurrentParentFSI;

		public IEExplorerControl(IETabItemControl tic)
			: base(tic)
		{
			InitializeComponent();

			// Right click behaviors are implemented by attaching the shared
			// FSI context menu to this control
			this.ContextMenu = IEContextMenuManager.SharedFSIContextMenu;

			// We do this to allow the IEFileSystemItemListView reference data bindings 
			// that are scoped to the immediate parent (to add appropriate view features)
			this.iEExplorerDetailsControl1.ParentExplorer = this;

			this.iEExplorerDetailsControl1.iEFileSystemItemListView.View = this.iEExplorerDetailsControl1.iEFileSystemItemListView.FindResource("detailsView") as ViewBase;
			allInstances.Add(this);

			// Starts on the root children until a parent item is set.
			this.iEExplorerDetailsControl1.iEFileSystemItemListView.ItemsSource = IERootFSI.SharedInstance.Children;
		}

		public override void RefreshWithFSI(IEFileSystemItem fsi)
		{

			// Invoke blocks the caller until the UI thread finishes the refresh, unlike
			// BeginInvoke elsewhere.
			this.iEExplorerDetailsControl1.iEFileSystemItemListView.Dispatcher.Invoke(new Action(delegate()
			{
				this.iEExplorerDetailsControl1.iEFileSystemItemListView.Items.Refresh();
			}));
		}
		 
		/// <summary>
		/// The fsi argument is passed on, but RefreshWithFSI only refreshes the list and never
		/// reads it.
		/// </summary>
		internal static void RefreshAllInstnacesWithFSI(IEFileSystemItem fsi)
		{
				foreach (IEExplorerControl iec in allInstances)
				{				
						iec.RefreshWithFSI(fsi);
				}			
		}

		private IEFileSystemItem _currentParentFSI ;
		public IEFileSystemItem CurrentParentFSI
		{
			get
			{
				return _currentParentFSI; 
			}
			set
			{
				this.SetCurrentParentFSI(value);
			}
        }

        /// <summary>
        /// Reacts only to the current parent; when it is selected in the nav bar or is the active
        /// item, the list is rebound to its children.
        /// </summary>
        private void PropertyChangedEventHandler(object sender, PropertyChangedEventArgs e)
        {
            if (sender == _currentParentFSI)
            {
                // A folder opened from the list is the active item, not selected in the nav bar;
                // its children load after it is shown, into a new collection.
                if (_currentParentFSI.IsSelectedInNavbar || _currentParentFSI == FileSystemItem.ActiveFSI)
                {
                    Console.WriteLine("Refreshing parent!!");
                    this.iEExplorerDetailsControl1.iEFileSystemItemListView.ItemsSource = _currentParentFSI.Children;
                    this.iEExplorerDetailsControl1.iEFileSystemItemListView.Items.Refresh();

                    // Photo roots and albums also refresh the tab's centre content area.
                    if (_currentParentFSI.FSIType == FSItemType.PhotosRoot || _currentParentFSI.FSIType == FSItemType.PhotoAlbum)
                        this.ParentTabItemControl.updateCenterContentAreaWithFSI(_currentParentFSI);
                }
            }
        }


		public override void FilterTextChanged(string filterTxt)
		{
			// Upper-casing both sides makes the match case-insensitive; an empty filter matches
			// every item.
			filterTxt = filterTxt.ToUpper();

			// Where is lazy, so the list re-evaluates against the live Children on each
			// enumeration. Fails if no parent item is set. A file without an extension has no
			// type and is matched by its name alone.
			IEnumerable<IEFileSystemItem> filteredCollection = _currentParentFSI.Children.Where(x => x.DisplayName.ToUpper().Contains(filterTxt) || x.TypeString?.ToUpper().Contains(filterTxt) == true); 
			this.iEExplorerDetailsControl1.iEFileSystemItemListView.ItemsSource = filteredCollection;
	}

		public override void SetCurrentParentFSI(IEFileSystemItem fsi)
		{
            // Setting the same item again does nothing, so the handler is never attached twice.
            if (_currentParentFSI != fsi)
            {
                if (_currentParentFSI != null)
                {
                    // Detached from the old parent first so its later changes no longer rebind
                    // this list.
                    _currentParentFSI.PropertyChanged -= PropertyChangedEventHandler;
                }
                this.isSettingCurrentParentFSI = true;
                this._currentParentFSI = fsi;

                // A null item or one with no children keeps the previous list and path on screen.
                if (fsi != null && fsi.Children != null)
                {
                    this.iEExplorerDetailsControl1.iEFileSystemItemListView.ItemsSource = fsi.Children;
                    this.iEExplorerDetailsControl1.iEFileSystemItemListView.Items.Refresh();

                    this.ParentTabItemControl.pathControl.SetCurrentFSI(fsi);
                }

                // Attached after the rebind, so this control's own assignment raises no handler
                // call.
                if (_currentParentFSI != null)
                {
                    _currentParentFSI.PropertyChanged += PropertyChangedEventHandler;
                }
            }
        }

        internal static void setCurrentParentFSIForAllInstances(IEFileSystemItem fsi)
        {
            foreach (IEExplorerControl iec in allInstances)
            {
                iec.SetCurrentParentFSI(fsi);
            }
        }

		public void SelectedFSIsChanged(List<IEFileSystemItem> currentSelection, object sender)
		{
			this.UpdateContextMenuWithFSI(currentSelection);
			
			// Only the first selected item is previewed; an empty selection leaves the preview
			// unchanged.
			if (currentSelection.Count > 0)
			{
				this.ParentTabItemControl.previewControl.PreviewFileSystemItem(currentSelection[0]);
			}
		}

		public void ActivateFSI(IEFileSystemItem fsi, object sender)
		{
			// Non-directories are ignored here.
			if(fsi.IsDirectory)
			{
				this.ParentTabItemControl.ParentWindow.SelectedFSIDirectory = fsi;
		}
		}
        private void UpdateContextMenuWithFSI(List<IEFileSystemItem> fsis)
        {
			IEContextMenuManager.UpdateContextMenuWithFSI(fsis, _currentParentFSI);
		}

		public List<IEFileSystemItem> SelectedFSIs
		{
			get
			{
				List<IEFileSystemItem> tempList = new List<IEFileSystemItem>();
				// Copies the selection so later selection changes do not alter the returned list.
				IList selectedCollection = this.iEExplorerDetailsControl1.iEFileSystemItemListView.SelectedItems;
				foreach (IEFileSystemItem fsi in selectedCollection)
				{
					tempList.Add(fsi);
				}
				return tempList;
			}
		}

		private void mi_NewFolder_Click(object sender, RoutedEventArgs e)
		{
			// Always asks for the name "New Folder" under the current parent.
			IEAction.AddNewFolderActionWithName("New Folder", _currentParentFSI);
		}

		private void mi_SelectAll_Click(object sender, RoutedEventArgs e)
		{
			this.iEExplorerDetailsControl1.iEFileSystemItemListView.SelectAll();
		}

		private void mi_Delete_Click(object sender, RoutedEventArgs e)
		{
			IEAction.AddDeleteActionWithSourceArray(this.SelectedFSIs);
		}

		private void mi_SaveAs_Click(object sender, RoutedEventArgs e)
		{
        }
        #endregion

		/// <summary>
		/// Maps a view mode to its resource key; any unlisted value returns null.
		/// </summary>
		public static string ResourceStringName(IEExplorerViewMode vm)
		{
			string name = null;
			switch (vm)
			{
				case IEExplorerViewMode.Details:
					{
						name = "detailsView";
						break;
					}
				case IEExplorerViewMode.SmallIcons:
					{
						name = "smallIconsView";
						break;
					}
				case IEExplorerViewMode.MediumIcons:
					{
						name = "mediumIconsView";
						break;
					}
				case IEExplorerViewMode.LargeIcons:
					{
						name = "largeIconsView";
						break;
					}
				case IEExplorerViewMode.Tiles:
					{
						name = "tilesView";
						break;
					}
			}
			return name;
		}

		IEExplorerViewMode _currentExplorerViewMode;
		public IEExplorerViewMode ExplorerViewMode
		{
			get
			{
				return _currentExplorerViewMode;
			}
			set
			{
				// Stores the mode only; the view changes through UpdateViewType.
				_currentExplorerViewMode = value;
			}
		}

		public void UpdateViewType(IEExplorerViewMode viewType)
		{
			_currentExplorerViewMode = viewType;	  
			string viewName = ResourceStringName(_currentExplorerViewMode);	 
			// FindResource throws if the key is null or not found, so unmapped modes fail here.
			this.iEExplorerDetailsControl1.iEFileSystemItemListView.View = this.iEExplorerDetailsControl1.iEFileSystemItemListView.FindResource(viewName) as ViewBase;
		}
	}
}
