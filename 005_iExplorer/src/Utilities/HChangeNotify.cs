using System;

namespace iExplorer
{
	/// <summary>
	/// Shell change events of SHChangeNotify (shell32; Windows only).
	/// </summary>
	[Flags]
	public enum HChangeNotifyEventID : int
	{
		SHCNE_CREATE = 0x00000002,
		SHCNE_DELETE = 0x00000004,
		SHCNE_MKDIR = 0x00000008,
		SHCNE_RMDIR = 0x00000010,
		SHCNE_UPDATEDIR = 0x00001000,
		SHCNE_UPDATEITEM = 0x00002000,
		SHCNE_ASSOCCHANGED = 0x08000000,
		SHCNE_ALLEVENTS = 0x7FFFFFFF,
	}

	/// <summary>
	/// How SHChangeNotify reads its items.
	/// </summary>
	[Flags]
	public enum HChangeNotifyFlags : int
	{
		SHCNF_IDLIST = 0x0000,
		SHCNF_PATHW = 0x0005,
		SHCNF_FLUSH = 0x1000,
		SHCNF_FLUSHNOWAIT = 0x2000,
	}
}
