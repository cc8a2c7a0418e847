// The newer windows name the tab and its preview pane MainTabControl and PreviewControl; the tree
// holds them as IETabItemControl and IEPreviewControl (one class each, under two names).
global using MainTabControl = iExplorer.IETabItemControl;
global using PreviewControl = iExplorer.IEPreviewControl;
// The navbar is iExplorer.Controls.Navbar; most files name it IENavbar.
global using IENavbar = iExplorer.Controls.Navbar;
// The older windows name the registration manager IERegistrationManager.
global using IERegistrationManager = iExplorer.RegistrationManager;
