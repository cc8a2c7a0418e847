using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.SMS;
using iExplorer.Tasks.Messages;

namespace iExplorer
{
	/// <summary>
	/// The Messages view of a backup: its conversations, the messages of the one selected, and
	/// the exports the title bar's menus ask for (their Tag names the format).
	/// </summary>
	public partial class IESMSControl : IECenterViewAreaUserControl
	{
		/// <summary>
		/// The formats a message item writes itself in (IESMSMessageItem.ExportString).
		/// </summary>
		public enum IESMSExportFormat { TXT, CSV }

		public IESMSControl()
		{
			InitializeComponent();
		}

		public IESMSControl(IETabItemControl parentTabItemControl) : this()
		{
		}

		public IEFSISMSRoot SMSFSI => CurrentParentFSI as IEFSISMSRoot;

		public List<Chat> Chats => SMSFSI?.smsDatabase?.GroupList;

		public override void OnCurrentParentFSIChanged() => OnPropertyChanged(nameof(Chats));

		// The load that parses the messages database ends here: the chats read from it are read again.
		protected override void FileSystemItem_ActiveFSIChildrenChanged(object sender, System.EventArgs e)
		{
			base.FileSystemItem_ActiveFSIChildrenChanged(sender, e);
			OnPropertyChanged(nameof(Chats));
		}

		Chat SelectedChat => lb_Chats.SelectedItem as Chat;

		// In the conversation's order, whatever the order they were picked in.
		List<MessagePart> SelectedMessageParts => lb_Messages.SelectedItems.Cast<MessagePart>().OrderBy(lb_Messages.Items.IndexOf).ToList();

		/// <summary>
		/// A chat's messages are read when it is selected; the messages list shows them once read.
		/// </summary>
		void lb_Chats_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			if (SelectedChat != null)
				Tasks.IETask.StartNew("Loading messages", SelectedChat.Populate);
		}

		void lb_Messages_SelectionChanged(object sender, SelectionChangedEventArgs e)
			=> titleBar.SelectedMessageParts = SelectedMessageParts;

		/// <summary>
		/// The menus name the formats in capitals ("TXT"), the exports read them in lower case.
		/// </summary>
		static MessageExportType ExportType(object sender)
			=> UserActionExportMessages.MessageExportTypeWithString(((sender as FrameworkElement)?.Tag as string)?.ToLowerInvariant());

		public void mi_ExportSelectedMessages_Click(object sender, RoutedEventArgs e)
			=> UserActionExportMessages.ExportMessages(SelectedMessageParts, ExportType(sender));

		public void mi_ExportChat_Click(object sender, RoutedEventArgs e)
		{
			if (SelectedChat != null)
				UserActionExportMessages.ExportChats(new List<Chat> { SelectedChat }, ExportType(sender));
		}

		public void btn_ExportAll_Click(object sender, RoutedEventArgs e)
			=> UserActionExportMessages.ExportChats(Chats, ExportType(sender));
	}
}
