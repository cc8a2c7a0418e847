using System.Windows;
using System.Windows.Controls;
using iExplorer.Utilities;

namespace iExplorer
{
	/// <summary>
	/// The Registration page of the preferences: the registration state and key of
	/// RegistrationManager, and the ways to register.
	/// </summary>
	public partial class IEPreferenceRegistration : UserControl
	{
		public IEPreferenceRegistration()
		{
			InitializeComponent();
			DataContext = RegistrationManager.SharedInstance;
		}

		private void btn_EnterKey_Click(object sender, RoutedEventArgs e)
		{
			IERegisterWindowDialog.Show(false, null, null);
		}

		private void btn_Buy_Click(object sender, RoutedEventArgs e)
		{
			MPUtilities.OpenPurchasePageURLInBrowser("Preferences - Registration");
		}
	}
}
