/*
 * Backs the address book view: when the control's parent item becomes an address book root, it
 * exposes that root's database, the selected group and contact, and several derived flags for
 * binding. Setters raise change notifications for the flags that depend on them, so the view
 * refreshes without reading the database itself. Menu handlers pass a set of contacts and an
 * export type read from the clicked item's Tag to UserActionExportContacts. Selecting a grid row
 * shows that person in the shared preview, and filter text narrows the contacts grid.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Tasks.UserActionTasks.Contacts;
using iExplorer.Utilities;

namespace iExplorer {
	/// <summary>
	/// Interaction logic for IEAddressBookControl.xaml
	/// </summary>
	public partial class IEAddressBookControl : IECenterViewAreaUserControl {
		#region Backing Fields

		private FileSystemItem		_currentParentFSI;
		private IEFSIAddressBookRoot	_addressBookFSI;
		private ABGroup				_selectedGroup;
		private ABPerson				_selectedContact;
		private Point				startPoint;

		#endregion

		#region Public Properties

		public override FileSystemItem CurrentParentFSI {
			get { return _currentParentFSI; }
			set {
				// The equality check skips redundant notifications when the same item is assigned
				// again.
				if( Equals( _currentParentFSI , value ) )
					return;

				_currentParentFSI = value;

				// This runs before the notification so AddressBookFSI is already updated when
				// listeners react to the change.
				this.OnCurrentParentFSIChanged();

				this.OnPropertyChanged( "CurrentParentFSI" );
			}
		}

		public IEFSIAddressBookRoot AddressBookFSI {
			get { return _addressBookFSI; }
			set {
				if( Equals( _addressBookFSI, value ) )
					return;

				_addressBookFSI = value;

				// These flags are computed from AddressBookFSI, so each must be re-raised whenever
				// the root changes.
				this.OnPropertyChanged( "DatabaseLoadingFinished" );
				this.OnPropertyChanged( "SelectedGroupIsEmpty" );
				this.OnPropertyChanged( "AddressBookIsEmpty" );
				this.OnPropertyChanged( "AddressBookFSI" );
			}
		}

		public ABGroup SelectedGroup {
			get { return _selectedGroup; }
			set {
				if( Equals( _selectedGroup , value ) )
					return;

				_selectedGroup = value;

				// The export menu caption and the emptiness flag both read SelectedGroup, so they
				// are refreshed with it.
				OnPropertyChanged( "ExportMenuGroupText" );

				OnPropertyChanged( "AddressBookIsEmpty" );
				this.OnPropertyChanged( "SelectedGroup" );
			}
		}
		public ABPerson SelectedContact {
			get { return _selectedContact; }
			set {
				if( Equals( _selectedContact , value ) )
					return;

				_selectedContact = value;
				OnPropertyChanged( "ExportMenuContactText" );

				this.OnPropertyChanged( "SelectedContact" );
			}
		}

		public string ExportMenuGroupText {
			// With no group selected, SelectedGroup?.Name is null and only that null is passed to
			// ToQuotedOrEmpty.
			get { return "Selected Group" + MPUtilities.ToQuotedOrEmpty( SelectedGroup?.Name ); }
		}

		public string ExportMenuContactText {
			get { return "Selected Contact" + MPUtilities.ToQuotedOrEmpty( SelectedContact?.DisplayName ); }
		}
		
		public bool DatabaseLoadingFinished {
			// Comparing to true turns a null anywhere in the chain into false.
			get { return AddressBookFSI?.AddressBookDatabase?.DatabaseLoadingFinished == true; }
		}

		public bool SelectedGroupIsEmpty {
			// If Persons is null, the lifted comparison null > 0 is false, so the negation yields
			// true. A missing list therefore counts as empty, just like a count of 0.
			get { return DatabaseLoadingFinished && !(AddressBookFSI?.AddressBookDatabase?.Persons?.Count > 0); }
		}

		public bool AddressBookIsEmpty {
			get { return DatabaseLoadingFinished && !(SelectedGroup?.Members?.Count > 0); }
		}

		#endregion

		#region Constructor

		public IEAddressBookControl() {
			InitializeComponent();

			// Whenever the active item's children change, the AddressBookIsEmpty binding is
			// re-evaluated.
			FileSystemItem.ActiveFSIChildrenChanged += FileSystemItem_ActiveFSIChildrenChanged1;
		}

		private void FileSystemItem_ActiveFSIChildrenChanged1( object sender, EventArgs e ) {
			
			this.OnPropertyChanged( "AddressBookIsEmpty" );
		}

		#endregion

		#region Methods

		public override void OnCurrentParentFSIChanged() {

			// A parent that is not an address book root makes this null, which also clears every
			// derived flag.
			this.AddressBookFSI = this.CurrentParentFSI as IEFSIAddressBookRoot;
		}

		#endregion

		#region Action Handlers

		private void ExportAll_Click( object sender, RoutedEventArgs e ) {

			var currentDB = AddressBookFSI?.AddressBookDatabase;

			var contacts = currentDB?.Persons;

			var menuItem = sender as MenuItem;

			var exportSettingString = menuItem.Tag as string;
			
			// The clicked item's Tag string selects the export type, so one handler serves every
			// format item in the menu.
			var exporTypeSetting = UserActionExportContacts.ContactExportTypeWithString( exportSettingString );
			
			UserActionExportContacts.ExportContacts( contacts , exporTypeSetting );
		
		}

		private void ExportSelectedGroup_Click( object sender, RoutedEventArgs e ) {

			var contacts = SelectedGroup?.Members;

			var menuItem = sender as MenuItem;

			var exportSettingString = menuItem.Tag as string;

			var exporTypeSetting = UserActionExportContacts.ContactExportTypeWithString( exportSettingString );

			UserActionExportContacts.ExportContacts( contacts , exporTypeSetting );

		}

		private void ExportSelectedContact_Click( object sender, RoutedEventArgs e ) {

			// The single contact is wrapped in a list so it goes through the same export call as
			// groups.
			var contacts = new List<ABPerson>() { SelectedContact };

			var menuItem = sender as MenuItem;

			var exportSettingString = menuItem.Tag as string;

			var exporTypeSetting = UserActionExportContacts.ContactExportTypeWithString( exportSettingString );

			UserActionExportContacts.ExportContacts( contacts , exporTypeSetting );

		}

		private void dgContacts_SelectionChanged( object sender , SelectionChangedEventArgs e ) {

			var selectedItemAsABPerson = dgContacts.SelectedItem as ABPerson;
			
			// A cleared selection returns early and leaves the current preview unchanged.
			if( selectedItemAsABPerson == null )
				return ;

			// The person is wrapped as an item under its backup's address book node so the shared
			// preview can display it.
			var fsiPerson = new IEFSIABPerson( selectedItemAsABPerson.ParentAddressBookDatabase.BackupRootFSI.fsi_AddressBook , selectedItemAsABPerson );

			MainTabControl.SharedInstance.PreviewControl.ActiveFSI = fsiPerson;
		}


		private List<FileSystemItem> SelectedItems {
			get {
				var fsiResult = new List<FileSystemItem>();
				
				// The foreach casts each selected row to ABPerson, so every selected item must be
				// one.
				foreach( ABPerson itemAsPAC in dgContacts.SelectedItems ) {
					var fsiPerson = new IEFSIABPerson( itemAsPAC.ParentAddressBookDatabase.BackupRootFSI.fsi_AddressBook , itemAsPAC );
					fsiResult.Add( fsiPerson );
				}

				return fsiResult;
			}
		}

		#endregion

		#region Filter Handling

		public override string SearchBoxPlaceholderText {
			get { return "Search Address Book"; }
		}

		public override bool SearchEnabled {
			get { return true; }
		}

		public override void OnFilterTextChanged() {

			if (AddressBookFSI == null) return;
			
			// Filtering selects the first group, provided the database has any groups.
			if( AddressBookFSI?.AddressBookDatabase.Groups?.Count > 0 )
				dgGroups.SelectedIndex = 0;

			// The grid's view is filtered: its ItemsSource stays bound to the selected group's members
			// (set here, it replaced that binding, so picking a group no longer changed the contacts shown).
			dgContacts.Items.Filter = x => ( x as ABPerson )?.MatchesFilterText( FilterText ) == true;
		}

		#endregion

	}
}
