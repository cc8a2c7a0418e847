namespace iExplorer
{
	// The start shows the welcome screen over the main window, as its modal dialog.
	internal partial class IEWelcomeScreen
	{
		public IEWelcomeScreen() : this(IEMainWindow.ActiveWindow)
		{
		}

		public void ShowModal()
		{
			var window = IEMainWindow.ShowAnyWindow();
			if (window != null)
				window.MDDialog = this;
		}
	}
}
