using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using Humanizer;
using iExplorer.Properties;
using iExplorer.Utilities;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for IEPreferences.xaml
	/// </summary>
	internal partial class IEPreferences : UserControl
	{
		/// <summary>
		/// Member order must match the TabItem order in the XAML, because tab indexes and enum
		/// values are mapped to each other by position.
		/// </summary>
		public enum PrefTabs : int { General, DeviceBackups, TransferPaths, iTunes, Metadata, DiskMounting, Messages, ReleaseNotes, Registration };

		// Singleton pattern
		public static IEPreferences SharedInstance { get; set; }
		public Settings Settings => Settings.Default;

		public IEPreferences()
		{
			// The most recently constructed panel becomes the shared instance.
			SharedInstance = this;

			// these keybindings are local to the preferences panel
			CommandBindings.Add(new CommandBinding(new RoutedUICommand("Esc", "IEClosePreferencesCommand", typeof(IEPreferences),
				   new InputGestureCollection(new List<InputGesture>() { new KeyGesture(Key.Escape), })), ExecutedClosePreferencesCommand, CanExecuteClosePreferencesCommand));

			InitializeComponent();
			// Every settings change is saved at once, so the tabs need no Save button.
			Settings.PropertyChanged += Settings_PropertyChanged;
		}

		private void Settings_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// Failures are sent to the bug tracker and never surface from inside the settings
			// setter that raised the event.
			try
			{
				if (e.PropertyName == "AllowInBackground")
				{
					// This must run before the save, so background mode takes effect even if the
					// save fails.
					App.UpdateShutdownModeFromPrefs();
				}

				Settings.Default.Save();
			}
			catch (Exception exc)
			{
				BugTracker.CaptureException(exc);
			}
		}

		private void btn_RestoreDefaults_Click(object sender, RoutedEventArgs e)
		{
			generalTab.RestoreDefaults();
			transferTab.RestoreDefaults();
			iTunesTab.RestoreDefaults();
			metadataTab.RestoreDefaults();
			dataExportingTab.RestoreDefaults();
			deviceBackupsTab.RestoreDefaults();
		}

		/// <summary>
		/// The older tabs keep their choices in their controls until their SavePreferences runs:
		/// the main window calls this when the panel closes.
		/// </summary>
		public void SavePreferences()
		{
			generalTab.SavePreferences();
			iTunesTab.SavePreferences();
			metadataTab.SavePreferences();
			dataExportingTab.SavePreferences();
		}

		private void btnClose_Click(object sender, RoutedEventArgs e)
		{
			IEMainWindow.ActiveWindow.SettingsIsOpen = false;
		}

		private void tabControl1_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (IEMainWindow.ActiveWindow != null)
				IEMainWindow.ActiveWindow.SettingsHeaderString = $"Settings   /   {TabNamesWithIndex(tabControl1.SelectedIndex)}";
		}

		/// <summary>
		/// Returns selected tab name with respect to the System.Enum description attribute
		/// </summary>
		/// <param name="idx">selected tab index</param>
		/// <returns></returns>
		private string TabNamesWithIndex(int idx)
		{
			// Example: index 2 is TransferPaths, which Humanizer shows as "Transfer paths". An
			// index outside the enum throws.
			return ((PrefTabs[])Enum.GetValues(typeof(PrefTabs)))
				.ToList()[idx]
				.Humanize();
		}

		#region KeyBindings
		private void ExecutedClosePreferencesCommand(object sender, ExecutedRoutedEventArgs e)
		{
			IEMainWindow.ActiveWindow.SettingsIsOpen = false;
		}

		private void CanExecuteClosePreferencesCommand(object sender, CanExecuteRoutedEventArgs e)
		{
			// Escape is always allowed while focus is inside the panel.
			e.CanExecute = true;
		}
		#endregion KeyBindings

		/// <summary>
		/// Opens the Preferences view to the specified tab
		/// </summary>
		/// <param name="s"></param>
		public void ActivateTab(PrefTabs s)
		{
			// This is queued on the dispatcher, so the selection applies after the work already
			// pending there.
			Dispatcher.BeginInvoke(new Action(() =>
			{
				tabControl1.SelectedIndex = (int)s;
			}));
		}
	}
}
