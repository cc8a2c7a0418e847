namespace iExplorer
{
	// What the items call on the main window.
	public partial class IEMainWindow
	{
		/// <summary>
		/// The folder shown: the active item. Its children start loading first without waiting
		/// (the navbar and the overview buttons pick it this way; the views follow the load).
		/// </summary>
		public FileSystemItem SelectedFSIDirectory
		{
			get => FileSystemItem.ActiveFSI;
			set { value?.LoadChildrenTask?.Start(); FileSystemItem.ActiveFSI = value; }
		}

		/// <summary>
		/// The window's modal dialog as the older windows name it (made on first use).
		/// </summary>
		public IEModalDialog ieModalDialog1 => _ieModalDialog1 ?? (_ieModalDialog1 = new IEModalDialog(Grid1));

		/// <summary>
		/// The older windows' main control: this window hosts its tab directly and has none (the
		/// older code reads it as "no active main control").
		/// </summary>
		internal IEMainControl iEMainControl1 => null;

		/// <summary>
		/// The connect screen takes the tab's place while no device is connected, unless the user
		/// went on from it to the backups.
		/// </summary>
		internal void DisplayOrHideConnectDeviceScreen()
		{
			bool show = !IERootFSI.SharedInstance.DeviceIsConnected && !IERootFSI.SharedInstance.doNotReshowConnectDeviceScreen;
			tabItemControl.Visibility = show ? System.Windows.Visibility.Collapsed : System.Windows.Visibility.Visible;
			if (!show) MainArea.Children.Remove(iEConnectDevice);
			else if (!MainArea.Children.Contains(iEConnectDevice)) MainArea.Children.Add(iEConnectDevice);
		}

		public void MoveBackInHistory() => FileSystemItem.MoveBackInHistory();

		public void MoveForwardInHistory() => FileSystemItem.MoveForwardInHistory();

		/// <summary>
		/// An item changed: the views showing it reload its children.
		/// </summary>
		public static void UpdateFSIForAll(FileSystemItem fsi) => FileSystemItem.OnActiveFSIChildrenChanged(fsi);
	}
}
