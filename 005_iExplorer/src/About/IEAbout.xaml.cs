using System;
using System.IO;
using System.Windows;

namespace iExplorer.About
{
    /// <summary>
    /// Interaction logic for IEAbout.xaml
    /// </summary>
    internal partial class IEAbout : Window
    {
        public IEAbout()
        {
            InitializeComponent();

            // FileMode.Open throws when the file is absent, so the window cannot be constructed
            // without the EULA file beside the application.
            FileStream stream = new FileStream(System.IO.Path.Combine(Utilities.MPUtilities.AppDirectory, "IE3-EULA.txt"), FileMode.Open);
            richTextBox1.Selection.Load(stream, DataFormats.Text);
            stream.Close();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            string registrationString = IERegistrationManager.RegistrationStatus == IERegistrationManager.IERegistrationStatus.IsRegistered ? "This is a registered copy of iExplorer." : "This copy of iExplorer is unregistered.";
            lbl_copyIsRegistered.Text = registrationString;

            // The end year comes from the local clock each time the window loads.
            lbl_copyright.Content = string.Format("Copyright 2008 - {0}", DateTime.Now.Year.ToString());

            lbl_version.Content = string.Format("Version: {0}", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());
        }

        private void hl_Selmelin_Click(object sender, RoutedEventArgs e)
        {
            Utilities.MPUtilities.OpenWebpageURL("http://www.vendor.example" + Utilities.MPUtilities.utmString());
        }
    }
}
