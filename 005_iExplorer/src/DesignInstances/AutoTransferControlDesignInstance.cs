using System.ComponentModel;

namespace iExplorer.DesignInstances
{
	// for demo purposes only
	public class AutoTransferControlDesignInstance : INotifyPropertyChanged
	{
		public bool ChildrenAreLoading => false;

		public static AutoTransferControlDesignInstance SharedInstance { get; } = new AutoTransferControlDesignInstance();

		public event PropertyChangedEventHandler PropertyChanged;
		public virtual void OnPropertyChanged(string propertyName)
		{
			// Copying the handler into a local keeps the null check and the call on the same
			// delegate, even if a subscriber is removed in between.
			PropertyChangedEventHandler handler = this.PropertyChanged;
			if (handler != null)
				handler(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
