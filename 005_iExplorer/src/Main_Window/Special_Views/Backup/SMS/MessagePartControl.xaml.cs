using System.Windows.Controls;

namespace iExplorer.Main_Window.Special_Views.Backup.SMS {
	/// <summary>
	/// One message part laid out for a page of the messages PDF; the paginator measures it to fill pages.
	/// </summary>
	public partial class MessagePartControl : UserControl {
		public MessagePartControl() {
			InitializeComponent();
		}
	}
}
