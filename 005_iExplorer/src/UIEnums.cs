namespace iExplorer
{
	/// <summary>
	/// The groups of the device overview's buttons.
	/// </summary>
	public enum IEOverviewButtonCategory { Unknown, All, Media, Data, FileBrowsing }

	/// <summary>
	/// The icon sizes of the explorer list, in the order of the icon size slider (0 to 2).
	/// </summary>
	public enum ExplorerIconDisplayMode { Large = 0, Medium = 1, Small = 2 }
}
