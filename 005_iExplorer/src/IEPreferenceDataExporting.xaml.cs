/*
 * Loads the PDF message-splitting setting into four radio buttons when the control is built, and
 * writes the checked choice back to user settings when SavePreferences runs. The stored strings
 * are "small", "medium", "large" and "dont".
 */
using System.Windows;
using System.Windows.Controls;

namespace iExplorer
{
    public partial class IEPreferenceDataExporting : UserControl
    {
        public IEPreferenceDataExporting()
        {
            InitializeComponent();

            if (Properties.Settings.Default.SplitPDFMessages == "small")
            {
                radio_splitMessagesSmall.IsChecked = true;
            }
            else if (Properties.Settings.Default.SplitPDFMessages == "medium")
            {
                radio_splitMessagesMedium.IsChecked = true;
            }
            else if (Properties.Settings.Default.SplitPDFMessages == "large")
            {
                radio_splitMessagesLarge.IsChecked = true;
            }
            else
            {
                // Covers "dont" and any other stored value, including an empty one.
                radio_splitMessagesDont.IsChecked = true;
            }
        }

        private void radio_splitMessages_Click_1(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Only changes the UI; nothing is stored until SavePreferences runs.
        /// </summary>
        public void RestoreDefaults()
        {
            radio_splitMessagesMedium.IsChecked = true;
        }

        public void SavePreferences()
        {
            // Checked in order small, medium, large; when none of them is checked, "dont" is
            // written.
            if (radio_splitMessagesSmall.IsChecked.Value)
            {
                Properties.Settings.Default.SplitPDFMessages = "small";
            }
            else if (radio_splitMessagesMedium.IsChecked.Value)
            {
                Properties.Settings.Default.SplitPDFMessages = "medium";
            }
            else if (radio_splitMessagesLarge.IsChecked.Value)
            {
                Properties.Settings.Default.SplitPDFMessages = "large";
            }
            else
            {
                Properties.Settings.Default.SplitPDFMessages = "dont";
            }
            // Without Save the new value holds only until the application exits.
            Properties.Settings.Default.Save();
        }
    }
}
