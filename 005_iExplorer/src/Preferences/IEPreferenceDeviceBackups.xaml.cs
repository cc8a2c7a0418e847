/*
 * Preferences panel that edits where device backups are searched for and where new backups are
 * created, both held on DeviceBackupUtils.SharedInstance. Folder dialogs feed AddSearchPath, which
 * also loads backups from the new folder. The handlers keep two rules: at least one search path
 * stays listed, and the new-backup directory is always among the search paths.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using iExplorer.Database_Parsing.Backups;
using iExplorer.Utilities;
using System.Windows.Forms;
using iExplorer.Utilities.Alert;

namespace iExplorer.Preferences
{
	public partial class IEPreferenceDeviceBackups : System.Windows.Controls.UserControl
	{
		public IEPreferenceDeviceBackups()
		{
			InitializeComponent();
		}

		public String CreateNewBackupRootDirectory { get; set; }
		
		/// <summary>
		/// Has no duplicate check of its own, so callers test Contains first; the list is assigned
		/// back through the setter so the change goes through the property, then backups in the
		/// folder are loaded at once.
		/// </summary>
		void AddSearchPath( string path )
		{
			var searchPaths = DeviceBackupUtils.SharedInstance.DeviceBackupSearchPaths;
			searchPaths.Add(path);
			DeviceBackupUtils.SharedInstance.DeviceBackupSearchPaths = searchPaths;
			MPDeviceBackup.LoadBackupsInDirectory(path);
		}
		
		void btnAddBackupLocation_Click( object sender, RoutedEventArgs e )
		{
			var fbd = new FolderBrowserDialog();
			fbd.Description = "Select a location to include when searching for device backups.";

			if( fbd.ShowDialog() != DialogResult.OK )
				return;

			// A folder that is already listed is ignored without any message.
			if(DeviceBackupUtils.SharedInstance.DeviceBackupSearchPaths.Contains(fbd.SelectedPath))
				return;
			
			AddSearchPath(fbd.SelectedPath);
		}

		void btnChangeNewBackupDirectory_Click( object sender, RoutedEventArgs e )
		{
			var fbd = new FolderBrowserDialog();
			fbd.Description = "Select the location to create new device backups.";
			fbd.ShowNewFolderButton = true;
			
			// The dialog opens at the current creation directory.
			fbd.SelectedPath = DeviceBackupUtils.SharedInstance.CreateNewBackupRootDirectory;
			
			if( fbd.ShowDialog() != DialogResult.OK )
				return;

			DeviceBackupUtils.SharedInstance.CreateNewBackupRootDirectory = fbd.SelectedPath;
			
			// Adding the new creation directory as a search path keeps the rule that the removal
			// handler enforces.
			if(!DeviceBackupUtils.SharedInstance.DeviceBackupSearchPaths.Contains(fbd.SelectedPath))
				AddSearchPath(fbd.SelectedPath);
		}

		void btnTrashSearchPath_Click(object sender, RoutedEventArgs e)
		{
			// Refuses removal when one or no paths remain, so the list never becomes empty this
			// way.
			if( DeviceBackupUtils.SharedInstance.DeviceBackupSearchPaths.Count <= 1 )
			{
				Alert.ShowAsync("Cannot remove path", "At least one search path is required. You must add another before removing the current one.");
				return;
			}
			
			var btn = e.OriginalSource as System.Windows.Controls.Button;
			// The path to remove comes from the data context of the row's button, that is, the
			// bound list entry.
			var path = btn.DataContext as String;
			
			if( path == DeviceBackupUtils.SharedInstance.CreateNewBackupRootDirectory )
			{
				Alert.ShowAsync("Cannot remove path", "The backup creation directory must be included as a backup search path.");
				return;
			}
			
			var searchPaths = DeviceBackupUtils.SharedInstance.DeviceBackupSearchPaths;
			searchPaths.Remove(path);
			DeviceBackupUtils.SharedInstance.DeviceBackupSearchPaths = searchPaths;
		}
		
		public void RestoreDefaults()
		{
			// Clears both settings: the creation directory becomes null and the search list
			// becomes a new empty list.
			DeviceBackupUtils.SharedInstance.CreateNewBackupRootDirectory = null;
			DeviceBackupUtils.SharedInstance.DeviceBackupSearchPaths = new List<string>();
		}
	}
}
