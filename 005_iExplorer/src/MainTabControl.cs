using System;
using System.ComponentModel;
using MaterialDesignThemes.Wpf;

namespace iExplorer
{
	/// <summary>
	/// What the newer windows use of the main window's tab (MainTabControl): the one shared
	/// instance, its preview pane, snackbar, search text, icon size and the active item.
	/// </summary>
	public partial class IETabItemControl : INotifyPropertyChanged
	{
		public static IETabItemControl SharedInstance { get; private set; }

		/// <summary>
		/// The main window's tab, made by its XAML.
		/// </summary>
		public IETabItemControl() : this(null, IEMainWindow.ActiveWindow)
		{
			SharedInstance = this;
			Snackbar1.MessageQueue = new SnackbarMessageQueue();
			// The centre area, path and navbar follow the active item (set from any thread; the
			// navbar kept its old selection, so clicking that item again did nothing).
			FileSystemItem.ActiveFSIChanged += (s, e) => Dispatcher.BeginInvoke(new Action(() =>
			{
				updateCenterContentAreaWithFSI(s as FileSystemItem);
				navbarControl.SelectFSI(s as FileSystemItem);
				OnPropertyChanged(nameof(ActiveFSI));
			}));
			tb_Search.TextChanged += (s, e) => OnPropertyChanged(nameof(SearchBoxText));
		}

		public IEPreviewControl PreviewControl => previewControl;

		public FileSystemItem ActiveFSI
		{
			get => FileSystemItem.ActiveFSI;
			set => FileSystemItem.ActiveFSI = value;
		}

		public string SearchBoxText
		{
			get => tb_Search.Text;
			set => tb_Search.Text = value;
		}

		IECenterViewAreaUserControl _activeCenterAreaControl;
		public IECenterViewAreaUserControl ActiveCenterAreaControl
		{
			get => _activeCenterAreaControl;
			set
			{
				if (_activeCenterAreaControl == value) return;
				_activeCenterAreaControl = value;
				OnPropertyChanged(nameof(ActiveCenterAreaControl));
			}
		}

		ExplorerIconDisplayMode _iconDisplayMode = ExplorerIconDisplayMode.Medium;
		public ExplorerIconDisplayMode IconDisplayMode
		{
			get => _iconDisplayMode;
			set
			{
				if (_iconDisplayMode == value) return;
				_iconDisplayMode = value;
				OnPropertyChanged(nameof(IconDisplayMode));
				OnPropertyChanged(nameof(IconDisplayModeRowHeight));
			}
		}

		/// <summary>
		/// The list's row height for the icon size: 64, 32 or 16.
		/// </summary>
		public int IconDisplayModeRowHeight
		{
			get
			{
				switch (IconDisplayMode)
				{
					case ExplorerIconDisplayMode.Large: return 64;
					case ExplorerIconDisplayMode.Small: return 16;
					default: return 32;
				}
			}
		}

		public event PropertyChangedEventHandler PropertyChanged;
		public void OnPropertyChanged(string name) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
	}
}
