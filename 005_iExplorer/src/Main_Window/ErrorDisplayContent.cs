using System;

namespace iExplorer
{
	/// <summary>
	/// What the explorer list shows in its centre when an item's children could not be loaded:
	/// a title, a message (when the error gives none) and a button with its action.
	/// </summary>
	public class ErrorDisplayContent
	{
		public string Title { get; set; }
		public string FallbackMessage { get; set; }
		public string ButtonText { get; set; }
		public Action ButtonAction { get; set; }
	}
}
