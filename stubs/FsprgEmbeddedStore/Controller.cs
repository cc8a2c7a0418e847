// Stand-in for FastSpring's embedded store controller, a billing service that can't be had here.
// It loads the store page (from StoreParameters.StoreBaseUrl, on this machine) into the web view and
// tells when the store and each page have loaded. The store answers unpaid: no order ever arrives
// from it. Only a test's own call to ReceiveOrder makes an order arrive.
using System;
using System.Windows.Controls;
using System.Windows.Navigation;
using FsprgEmbeddedStore.Model;

namespace FsprgEmbeddedStore
{
    public class DidLoadStoreEventArgs : EventArgs
    {
        public DidLoadStoreEventArgs(Uri url)
        {
            Url = url;
        }

        public Uri Url { get; }
    }

    public class DidLoadPageEventArgs : EventArgs
    {
        public DidLoadPageEventArgs(Uri url)
        {
            Url = url;
        }

        public Uri Url { get; }
    }

    public class DidReceiveOrderEventArgs : EventArgs
    {
        public DidReceiveOrderEventArgs(Order order)
        {
            Order = order;
        }

        public Order Order { get; }
    }

    public delegate void DidLoadStoreHandler(object sender, DidLoadStoreEventArgs args);
    public delegate void DidLoadPageEventHandler(object sender, DidLoadPageEventArgs args);
    public delegate void DidReceiveOrderEventHandler(object sender, DidReceiveOrderEventArgs args);

    public class Controller
    {
        private WebBrowser _webView;
        private Uri _storeUrl;

        public event DidLoadStoreHandler DidLoadStore;
        public event DidLoadPageEventHandler DidLoadPage;
        public event DidReceiveOrderEventHandler DidReceiveOrder;

        /// <summary>The browser the store pages are shown in.</summary>
        public WebBrowser WebView
        {
            get => _webView;
            set
            {
                if (_webView != null) _webView.LoadCompleted -= WebView_LoadCompleted;
                _webView = value;
                if (_webView != null) _webView.LoadCompleted += WebView_LoadCompleted;
            }
        }

        /// <summary>Shows the store page for the parameters in the web view.</summary>
        public void LoadWithParameters(StoreParameters parameters)
        {
            _storeUrl = parameters.ToURL;
            _webView?.Navigate(_storeUrl);
        }

        private void WebView_LoadCompleted(object sender, NavigationEventArgs e)
        {
            if (_storeUrl != null && e.Uri == _storeUrl)
                DidLoadStore?.Invoke(this, new DidLoadStoreEventArgs(e.Uri));
            DidLoadPage?.Invoke(this, new DidLoadPageEventArgs(e.Uri));
        }

        /// <summary>Makes an order arrive as if the store had sent it. For tests only: nothing here calls it.</summary>
        public void ReceiveOrder(Order order)
        {
            DidReceiveOrder?.Invoke(this, new DidReceiveOrderEventArgs(order));
        }
    }
}
