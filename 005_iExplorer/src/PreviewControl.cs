using System.Windows;

namespace iExplorer
{
	/// <summary>
	/// What the newer windows use of the preview pane (PreviewControl).
	/// </summary>
	public partial class IEPreviewControl
	{
		/// <summary>
		/// The item previewed; setting it previews it.
		/// </summary>
		public FileSystemItem ActiveFSI
		{
			get => CurrentFSI;
			set { if (value != null) PreviewFileSystemItem(value); }
		}

		public FrameworkElement PlayerControl => ctrl_mediaPreviewControl.qtHost;

		public void StopPreviewPlayback() => ctrl_mediaPreviewControl.StopPreviewPlayback();
	}
}
