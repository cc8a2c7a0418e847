/*
 * Hosts an embedded store page in a browser control and turns a completed order into a stored
 * registration key. The constructor wires the store controller to the browser and its events, then
 * starts loading the store. When an order arrives, its license code is handed to the registration
 * manager and the browser moves to a completion page. The buttons either reopen the store in the
 * external browser or close the window.
 */
using System.Text;
using System.Windows;
using System.Windows.Controls;


using FsprgEmbeddedStore;
using FsprgEmbeddedStore.Model;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEFastSpringPurchaseWindow.xaml
    /// </summary>
    public partial class IEFastSpringPurchaseWindow : Window
    {
        private const string SELMELIN_STORE_ID = "selmelin";
        private const string IEXPLORER_PRODUCT_ID = "iexplorer";

        /// <summary>
        /// The browser control and event handlers are attached before LoadWithParameters so that
        /// events raised by the load reach this window.
        /// </summary>
        public IEFastSpringPurchaseWindow()
        {
            this.InitializeComponent();
            
            this.DataContext = new DataContext();
            this.DataContext.FastSpringStoreController = new Controller();

            this.DataContext.FastSpringStoreController.WebView = wb_StoreBrowser;
            this.DataContext.FastSpringStoreController.DidLoadStore += new DidLoadStoreHandler(DidLoadStore);
            this.DataContext.FastSpringStoreController.DidLoadPage += new DidLoadPageEventHandler(DidLoadPage);
            this.DataContext.FastSpringStoreController.DidReceiveOrder += new DidReceiveOrderEventHandler(DidReceiveOrder);

            this.DataContext.FastSpringStoreParameters = new StoreParameters();
            this.DataContext.FastSpringStoreParameters.StoreId = SELMELIN_STORE_ID;
            this.DataContext.FastSpringStoreParameters.ProductId = IEXPLORER_PRODUCT_ID;
            this.DataContext.FastSpringStoreParameters.OrderProcessType = OrderProcessType.Instant;
            this.DataContext.FastSpringStoreParameters.Mode = Mode.Active;
            this.DataContext.FastSpringStoreController.LoadWithParameters(this.DataContext.FastSpringStoreParameters);
        }

        /// <summary>
        /// Setting Content to null detaches grid_ContentArea from this window, because a WPF
        /// element can have only one logical parent and the modal dialog must adopt it.
        /// </summary>
        public void ShowAsModal() {
            
            Content = null;
            IEMainWindow.ActiveWindow.ieModalDialog1.ShowCustomDialog(grid_ContentArea, btn_ContinueTrial, false);
        }

        /// <summary>
        /// Cleared when the store loads and set when an order arrives.
        /// </summary>
        private Order _receivedOrder;

        private void DidLoadStore(object sender, DidLoadStoreEventArgs args) {
            _receivedOrder = null;
        }

        private void DidLoadPage(object sender, DidLoadPageEventArgs args) {
        }

        /// <summary>
        /// Only the first order item is read. The key is found by walking the raw data through
        /// "Fulfillment", then "iekey", to "LicenseCode".
        /// </summary>
        private void DidReceiveOrder(object sender, DidReceiveOrderEventArgs args) {
            _receivedOrder = args.Order;

            OrderItem orderItem = _receivedOrder.FirstOrderItem;

            PlistDict rawDictionary = orderItem.Raw;
            PlistDict fulfillmentDictionary = rawDictionary.GetDict("Fulfillment");
            PlistDict ieKeyDictionary = fulfillmentDictionary.GetDict("iekey");

            string registrationKey = ieKeyDictionary.GetString("LicenseCode", "");

            IERegistrationManager.SetRegistryRegKey(registrationKey);

            // The string from utmString is appended straight onto the completion page address.
            wb_StoreBrowser.Navigate("http://www.selmelin.com/iexplorer/purchase-complete.php" + iExplorer.Utilities.MPUtilities.utmString());

            // After a purchase, "Finish" still runs btn_ContinueTrial_Click, which just closes the
            // window.
            btn_PurchaseInExternalBrowser.Visibility = Visibility.Visible;
            btn_ContinueTrial.Content = "Finish";
        }

        /// <summary>
        /// Hides the base DataContext with a typed view. The getter casts whatever the base holds,
        /// and the constructor always sets this class.
        /// </summary>
        private DataContext DataContext
        {
            get { return (DataContext)base.DataContext; }
            set { base.DataContext = value; }
        }
                
        /// <summary>
        /// Builds a fresh parameter set rather than reusing the embedded one, adding the current
        /// culture's two-letter language, for example "de" under German. The resulting URL opens in
        /// the default browser, and the modal dialog is hidden before the window closes.
        /// </summary>
        private void btn_PurchaseInExternalBrowser_Click(object sender, RoutedEventArgs e)
        {
            StoreParameters parameters = new StoreParameters()
            {
                OrderProcessType = OrderProcessType.Instant,
                StoreId = SELMELIN_STORE_ID,
                ProductId = IEXPLORER_PRODUCT_ID,
                Mode = Mode.Active,
                Language = System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
            };

            System.Diagnostics.Process.Start(parameters.ToURL.ToString());

            IEMainWindow.ActiveWindow.ieModalDialog1.HideHandlerDialog();
            this.Close();
        }

        private void btn_ContinueTrial_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }

    /// <summary>
    /// Represents the data exchanged with the embedded store.
    /// </summary>
    class DataContext
    {
        /// <summary>
        /// Stores the store parameters used 
        /// for transition.
        /// </summary>
        public StoreParameters FastSpringStoreParameters { get; set; }

        /// <summary>
        /// Reference to the store controller.
        /// </summary>
        public Controller FastSpringStoreController { get; set; }
    }

}
