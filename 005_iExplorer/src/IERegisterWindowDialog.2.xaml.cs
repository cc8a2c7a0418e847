/*
 * Registration dialog and static manager that check, store and report a license key. As the user
 * types, the key box is reformatted into dash-separated groups of five uppercase characters. Once
 * 25 characters are present, a background thread pauses, classifies the key and posts the outcome
 * to the UI through the Dispatcher. The manager normalizes keys to lowercase letters and digits,
 * rejects entries on its blocked list, and tests each group of five against arithmetic rules per
 * key type. A valid key is written under the current user's registry and the cached
 * RegistrationStatus is recomputed, which updates the main window's register button and menu.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Navigation;
using System.Net;
using System.Threading;
using System.Windows.Threading;
using System.IO;

using iExplorer.Utilities;
using Spark.CustomCalenderSpace;
using System.Diagnostics;
using System.Windows.Automation.Peers;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IERegisterWindowDialog.xaml
    /// </summary>
    internal partial class IERegisterWindowDialog : Window
    {
        /// <summary>
        /// Holds the dashed, uppercased text as it stood when 25 characters were reached;
        /// validateKey reads it from the worker thread.
        /// </summary>
        private string _currentKey;
        /// <summary>
        /// Re-entry guard: assigning txt_RegKey.Text inside the TextChanged handler raises
        /// TextChanged again, and this flag makes that nested call do nothing.
        /// </summary>
        private bool isUpdatingRegKeyText;

        /// <summary>
        /// Seconds left in the countdown. The queued label updates read the field when they run,
        /// not when they are posted, so a label can show a value already decremented.
        /// </summary>
        private int tmrCountDown = 60;
        /// <summary>
        /// Latest validation worker; a newer complete entry aborts it if it is still alive before
        /// starting its own.
        /// </summary>
        private Thread _validationThread;

        public IERegisterWindowDialog()
        {
            this.InitializeComponent();
            
            this.Owner = App.Current.MainWindow;

            this.lbl_keyStatus.Text = "";
            // The countdown label stays hidden unless ShowModalWithTimer makes it visible.
            lbl_TimeRemaining.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Shows the window modelessly with Close disabled; only the countdown thread re-enables
        /// it, about 60 seconds later.
        /// </summary>
        public void ShowDialogWithTimer()
        {
            //NOP when we're in silent mode
            if (App.IsSilentMode)
                return;

            btn_Close.IsEnabled = false;
            // The countdown sleeps one second per tick, so it runs on its own thread and never
            // blocks the UI.
            Thread t = new Thread(new ThreadStart(TimerThreadStart));
            t.Start();
            this.Show();
        }

        /// <summary>
        /// Like ShowDialogWithTimer, but the content is hosted in the main window's modal dialog.
        /// The button and label changes are posted through BeginInvoke so they run on this window's
        /// Dispatcher thread.
        /// </summary>
        public void ShowModalWithTimer()
        {
            //NOP when we're in silent mode
            if (App.IsSilentMode)
                return;

            this.Dispatcher.BeginInvoke(new Action(() =>
               {
                   btn_Close.IsEnabled = false;
                   btn_Close.Content = "Wait...";
                   lbl_TimeRemaining.Visibility = Visibility.Visible;
               }));

            Thread t = new Thread(new ThreadStart(TimerThreadStart));
            t.Start();
            // Clearing Content detaches grid_MainArea from this Window so it can be given a new
            // parent in the modal dialog; an element can have only one visual parent.
            this.Content = null;
            IEMainWindow.ActiveWindow.ieModalDialog1.ShowCustomDialog(this.grid_MainArea, btn_Close, false);
        }

        /// <summary>
        /// Same hosting as ShowModalWithTimer but without a countdown, so Close stays enabled.
        /// </summary>
        public void ShowModal()
        {
            this.Content = null;
            IEMainWindow.ActiveWindow.ieModalDialog1.ShowCustomDialog(this.grid_MainArea, btn_Close, false);
        }

        private void TimerThreadStart()
        {
            tmrCountDown = 60;
            while (tmrCountDown > 0)
            {
                // Stops early once the Dispatcher is shutting down, since updates posted to it
                // would no longer run.
                if (this.Dispatcher.HasShutdownStarted || this.Dispatcher.HasShutdownFinished)
                {
                    break;
                }

                this.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        lbl_TimeRemaining.Content = string.Format("Please Wait...  {0}", tmrCountDown);
                    }));

                // Ticks 60 times, showing 60 down to 1, and leaves the loop with tmrCountDown at
                // 0.
                tmrCountDown--;
                Thread.Sleep(1000);
            }

            // Runs after either a full countdown or an early stop, restoring the label and the
            // Close button on the UI thread.
            this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    lbl_TimeRemaining.Content = "";
                    btn_Close.IsEnabled = true;
                    btn_Close.Content = "Close";
                }));
        }

        private void btn_BuyCode_Click(object sender, RoutedEventArgs e)
        {
            MPUtilities.OpenPurchasePageURLInBrowser();
        }

        /// <summary>
        /// Runs on _validationThread after a two-second pause. It sorts the key into one of three
        /// outcomes: blocked (Pirate), accepted (any type other than Invalid), or invalid. All UI
        /// work goes through the Dispatcher.
        /// </summary>
        private void validateKey()
        {
            Thread.Sleep(2000);

            IERegistrationManager.IERegistrationKeyType keyType = IERegistrationManager.IsRegistrationKeyValid(_currentKey);

            string statusStr = "";
            Brush txtClr = Brushes.Black;
            bool isPirate = false;

            if (keyType == IERegistrationManager.IERegistrationKeyType.Pirate)
            {
                isPirate = true;
            }
            else if (keyType != IERegistrationManager.IERegistrationKeyType.Invalid)
            {
                // Stores the key and resets the cached status; recomputing the status also posts
                // the main window's button and menu update.
                IERegistrationManager.SetRegistryRegKey(_currentKey);
                statusStr = "Thank you for registering iExplorer!";
                txtClr = Brushes.Black;
       
                // Success state: the purchase button and key box are disabled and the green check
                // is shown.
                this.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        btn_BuyCode.IsEnabled = false;
                        txt_RegKey.IsEnabled = false;

                        btn_Close.Focus();
                        btn_Close.Content = "Complete";
                        img_greenCheck.Visibility = Visibility.Visible;

                        IEMainWindow.ActiveWindow.SetRegistrationMenuVisibility();
                    }));

                
                // The page's query string comes from utmString and carries the key type code and
                // the encoded key.
                MPUtilities.OpenWebpageURL("http://www.selmelin.example/iexplorer/thankyou.php" + IERegistrationManager.utmString(keyType, _currentKey));

                // Posted to the main window's Dispatcher. The sleep inside blocks that UI thread
                // for two seconds before Activate brings the main window forward.
                IEMainWindow.ActiveWindow.Dispatcher.BeginInvoke(new Action(()=>
                {
                    Thread.Sleep(2000);
                    IEMainWindow.ActiveWindow.Activate();
                }));
            }
            else
            {
                statusStr = "The key you entered appears to be invalid.";
                txtClr = Brushes.DarkRed;
            }

            

            // One UI update covers all three outcomes. isPirate chooses between plain status text
            // and a message followed by a coupon link.
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                if (!isPirate)
                {
                    lbl_keyStatus.Text = statusStr;
                    lbl_keyStatus.Foreground = txtClr;
                }
                else
                {

                    // The message is built from Inlines rather than Text so a Hyperlink can follow
                    // it in the same text block.
                    lbl_keyStatus.Inlines.Clear();
                    lbl_keyStatus.Inlines.Add("Oops! That registration key has exceeded the number of times for which it is licensed. Get a new iExplorer license now for 15% off using coupon code: ");

                    string coupon;
                    // The coupon depends on the status of the key stored in the registry, not on
                    // the key just typed. The status is IsPirated only when the stored key is
                    // itself on the blocked list.
                    if (IERegistrationManager.RegistrationStatus == IERegistrationManager.IERegistrationStatus.IsPirated)
                        coupon = "ADDITIONALKEY";
                    else
                        coupon = "ADDITIONALLICENSE";

                    string buyUrl = string.Format("https://sites.fastspring.com/selmelin/instant/iexplorer?coupon={0}", coupon);

                    var couponLink = new Hyperlink { NavigateUri = new Uri(buyUrl) };
                    couponLink.Inlines.Add(coupon);
                    // A click hands the link's address to Process.Start, which opens it with the
                    // system's default handler.
                    couponLink.RequestNavigate += Hyperlink_RequestNavigate;
                    lbl_keyStatus.Inlines.Add(couponLink);

                    lbl_keyStatus.Foreground = Brushes.DarkRed;


                }     
            }));
        }



   

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            Process.Start(e.Uri.ToString());
        }

        /// <summary>
        /// Example: typing "abcde12345x" strips dashes and uppercases to "ABCDE12345X", giving 11
        /// characters and two dashes. Dashes go in at 5 and then 11, producing "ABCDE-12345-X", and
        /// the status shows 14 characters remaining.
        /// </summary>
        private void txt_RegKey_TextChanged(object sender, TextChangedEventArgs e)
        {
            if (!isUpdatingRegKeyText)
            {
                isUpdatingRegKeyText = true;

                string txt = txt_RegKey.Text;
                int cIndex = txt_RegKey.CaretIndex;
                //is cursor at end of the string
                bool isCursorAtEnd = txt.Length == cIndex;

                txt = txt.Replace("-", "").ToUpper();

                int charCount = txt.Length;

                // At most four dashes are inserted, so 25 characters form five groups. The "+ i"
                // skips the dashes already inserted. An exact multiple of five, such as 10
                // characters, gets a trailing dash: "ABCDE-12345-".
                int totDashes = Math.Min(charCount/5, 4);
                for (int i = 0; i < totDashes; i++)
                {
                    int indexToInsert = (i+1)*5 + i;
                    txt = txt.Insert(indexToInsert, "-");
                }

                txt_RegKey.Text = txt;
                // With the caret at the end it follows the new end. Otherwise it keeps its old
                // index, which can shift it relative to the characters when dashes are added or
                // removed before it.
                if (isCursorAtEnd)
                    txt_RegKey.CaretIndex = txt.Length;
                else
                    txt_RegKey.CaretIndex = cIndex;

                // charCount counts every non-dash character, including spaces. More than 25 gives
                // a negative count shown in red; exactly 25 starts validation.
                int remaining =  25 - charCount;

                if (remaining != 0)
                {
                    lbl_keyStatus.Text = string.Format("{0} characters remaining.", remaining);
                    lbl_keyStatus.Foreground = (remaining > 0) ? Brushes.Black : Brushes.Red;
                }
                else
                {
                    lbl_keyStatus.Text = string.Format("Validating...");

                    _currentKey = txt;

                    //stop any other validation threads running
                    if (_validationThread != null)
                    {
                        // A still-running earlier worker is aborted before the new one starts.
                        if (_validationThread.IsAlive)
                            _validationThread.Abort();
                    }

                    _validationThread = new Thread(validateKey);
                    _validationThread.Start();
                }


                // Cleared only after the Text and CaretIndex assignments, so the TextChanged
                // events they raised were ignored.
                isUpdatingRegKeyText = false;
            }

        }




        private void btn_Close_Click(object sender, RoutedEventArgs e)
        {
            // Hides the host dialog that ShowModal and ShowModalWithTimer placed grid_MainArea
            // into.
            IEMainWindow.ActiveWindow.ieModalDialog1.HideHandlerDialog();
        }
    }

    /// <summary>
    /// Static key handling; the computed status is cached in a static field for the life of the
    /// process.
    /// </summary>
    internal class IERegistrationManager
    {
        public enum IERegistrationStatus
        {
            Unknown,
            IsNotRegistered,
            IsRegistered,
            IsPirated,
        };

        /// <summary>
        /// The numbers matter. CheckRegKeyOf25Chars tries types 0 to 2 in order, and
        /// isValidRegSegment adds (int)keyType to its last check, so renumbering changes which keys
        /// are accepted.
        /// </summary>
        public enum IERegistrationKeyType
        {
            Selmelin = 0,
            NextEdge = 1,
            ReLaunch = 2,
            Pirate = 3,
            Invalid = 4,
        }

        private const string REGISTRY_PATH = @"HKEY_CURRENT_USER\Software\Selmelin\iExplorer\";



        /// <summary>
        /// Unknown means not yet computed. The getter fills it once, and SetRegistryRegKey resets
        /// it to force a recompute.
        /// </summary>
        private static IERegistrationStatus _registrationStatus = IERegistrationStatus.Unknown;
        public static IERegistrationStatus RegistrationStatus
        {
            get
            {
                // A missing registry value reads as null and classifies as Invalid, so it yields
                // IsNotRegistered.
                if (_registrationStatus == IERegistrationStatus.Unknown)
                {
                    string rawRegKey = ReadRegistryRegKey();
                    IERegistrationKeyType type = IsRegistrationKeyValid(rawRegKey);

                    if (type == IERegistrationKeyType.Pirate)
                        _registrationStatus = IERegistrationStatus.IsPirated;
                    else if (IsRegistrationKeyValid(rawRegKey) != IERegistrationKeyType.Invalid)
                        _registrationStatus = IERegistrationStatus.IsRegistered;
                    else
                        _registrationStatus = IERegistrationStatus.IsNotRegistered;

                    // UpdateUIForRegistrationStatus reads RegistrationStatus again. The field is
                    // already set at this point, so that read returns the cached value instead of
                    // recursing.
                    UpdateUIForRegistrationStatus();
                }


                return _registrationStatus;
            }
        }

        public static void UpdateUIForRegistrationStatus()
        {
            var vis_RegNowBtns = Visibility.Visible; //default
            if (RegistrationStatus == IERegistrationStatus.IsRegistered) //is registered
            {
                vis_RegNowBtns = Visibility.Hidden;
            }

            // Skipped when there is no active main window or its register button is null; the
            // cached status is still set.
            if (IEMainWindow.ActiveWindow != null && IEMainWindow.ActiveWindow.btn_RegisterIExplorer != null) ////NOP if window is not active
            {
                IEMainWindow.InvokeOnActiveOnNotAtAll(false, new Action(() =>
                {
                    IEMainWindow.ActiveWindow.btn_RegisterIExplorer.Visibility = vis_RegNowBtns;
                    IEMainWindow.ActiveWindow.SetRegistrationMenuVisibility();
                }));
            }
        }

        /// <summary>
        /// Only null yields Invalid directly. Any other input is normalized first, so case, dashes
        /// and spaces don't affect the result.
        /// </summary>
        public static IERegistrationKeyType IsRegistrationKeyValid(string rawCode)
        {
            IERegistrationKeyType result = IERegistrationKeyType.Invalid;

            if (rawCode != null)
            {
                string code = RegKeyDataStringWithRawString(rawCode);
                result = CheckRegKeyOf25Chars(code);
            }

            return result;
        }

        /// <summary>
        /// Stores the normalized form (lowercase, no dashes) under "regCode", then recomputes the
        /// cached status. An exception is written to the console, and the cached status is left as
        /// it was.
        /// </summary>
        public static void SetRegistryRegKey(string regKey)
        {
            try
            {
                regKey = RegKeyDataStringWithRawString(regKey);
                Microsoft.Win32.Registry.SetValue(REGISTRY_PATH, "regCode", regKey);
                _registrationStatus = IERegistrationStatus.Unknown;
                var i = RegistrationStatus; //call RegistrationStatus to update _registrationStatus
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
            }
        }

        /// <summary>
        /// Returns true only when the POST got a response without throwing. A stored value shorter
        /// than 25 characters makes Substring throw, which the catch turns into false.
        /// </summary>
        public static bool SendRegistrationKeyToSelmelinServer()
        {
            bool didSend = false;

            string rawRegKey = ReadRegistryRegKey();
            if (rawRegKey != null)
            {
                try
                {
                    string regKey = ReadRegistryRegKey();
                    string path = "http://www.selmelin.example/iexplorer/reg-key-app-log.php";
                    // The stored value has no dashes, so they are put back here, one after each
                    // group of five.
                    regKey = regKey.Substring(0, 5) + "-" + regKey.Substring(5, 5) + "-" + regKey.Substring(10, 5) + "-" + regKey.Substring(15, 5) + "-" + regKey.Substring(20, 5);
                    string ppm = "regkey=" + regKey;

                    byte[] dataStream = Encoding.UTF8.GetBytes(ppm);
                    HttpWebRequest httpReq = (HttpWebRequest)WebRequest.Create(path);

                    httpReq.UserAgent = "iExplorer PC";
                    httpReq.Method = "POST";
                    httpReq.ContentType = "application/x-www-form-urlencoded";
                    httpReq.ContentLength = dataStream.Length;
                    Stream newStream = httpReq.GetRequestStream();
                    newStream.Write(dataStream, 0, dataStream.Length);
                    newStream.Close();

                    // The response is closed unread; only reaching this point counts as sent.
                    HttpWebResponse httpResp = (HttpWebResponse)httpReq.GetResponse();
                    httpResp.Close();

                    didSend = true;
                }
                catch (Exception) { }
            }

            return didSend;
        }


        //data retrieval
        private static string ReadRegistryRegKey()
        {
            string data = null;
            try
            {
                // A missing value returns the null default. A non-string value fails the cast and
                // is caught, so null is returned in both cases.
                data = (string)Microsoft.Win32.Registry.GetValue(REGISTRY_PATH, "regCode", null);
            }
            catch (Exception e)
            {
                Console.WriteLine("Error Reading Registry: " + e);
            }
            return data;
        }

        /// <summary>
        /// Lowercases, then removes every character that is not an ASCII digit or a to z. For
        /// example, "AbC-12 x" becomes "abc12x", and null becomes "".
        /// </summary>
        private static string RegKeyDataStringWithRawString(string raw)
        {
            if (raw == null) return "";
            string charsToStrip = "[^0-9a-z]";
            string newStr = System.Text.RegularExpressions.Regex.Replace(raw.ToLower(), charsToStrip, "");
            return newStr;
        }

        ////////////////////////////
        private static List<string> PirateKeyList = new List<string>
        {
            "NXIY3-CLGW1-KU8NS-AJ6LQ-KUZFJ",
            "HRBRV-7G3IM-IS2HL-LV4JN-V5BRV",
            "5E9PT-MW2HL-R1ZFJ-BK9PT-R1CSW",
            "6FQ6A-QZT9D-KU7MR-T3L26-MWDTX",
            "2BUAE-NXXDH-T3M37-T3WCG-LVP59",
            "S2R7B-CL8NS-QZN48-9IYEI-7GVBF",
            "7GEUY-JTCSW-Y8L26-DMAQU-CLYEI",
            "3CK15-CLWCG-DMGW1-R1JZ4-6FWCG",
            "BKFVZ-Z9DTX-BKJZ4-FPIY3-U4BRV",
            "LVXDH-EN6LQ-X73IM-S2FVZ-ENWCG",
            "5E8NS-9I5KP-AJK15-DMJZ4-U48NS",
            "S28NS-LVP59-S2Q6A-X7M37-MWVBF",
            "QZWCG-X7N48-HRN48-R13IM-HRS8C",
            "NX?Y3-CLGW1-KU8NS-AJ6LQ-KUZFJ",
            "HRBRV-7G3?M-?S2HL-LV4JN-V5BRV",
            "T3DTX-KUDTX-MWN48-CLR7B-KUDTX",
            "R1T9D-ISK15-QZXDH-MWCSW-R1T9D",
            "LVM37-4DIY3-T3IY3-GQK15-6FHX2",
            "V5DTX-9IGW1-QZHX2-U4FVZ-V54JN",
            "R1P59-AJ8NS-V58NS-CLUAE-GQYEI",
            "3CVBF-2BGW1-ISM37-8HP59-PY8NS",
            "BK7MR-CLZFJ-6F4JN-S2JZ4-BKYEI",
            "CLGW1-5EL26-LVK15-4DQ6A-ENT9D",
            "5E7MR-ENBRV-JTK15-KUGW1-HRUAE",
            "3CFVZ-6FFVZ-7GFVZ-Y8XDH-HRXDH",
            "R1S8C-U4N48-NXEUY-X7N48-W6DTX",
            "9IVBF-U4T9D-NXJZ4-QZ9PT-MWUAE",
            "2B9PT-DM2HL-3CT9D-BKAQU-4D3IM",
            "NXT9D-AJ1GK-W6M37-QZJZ4-7GUAE",
            "1AYEI-LV4JN-S2WCG-3CYEI-DMUAE",
            "7GS8C-ISM37-ENYEI-6FR7B-NXXDH",
            "ISAQU-AJAQU-AJAQU-AJAQU-AJAQU",
            "ENVBF-NX6LQ-W6XDH-1A4JN-T3BRV",
            "KUT9D-3CR7B-JTXDH-PY3IM-7G2HL",
            "Z9XDH-NXM37-MW5KP-5EEUY-V5WCG",
            "5EAQU-2BR7B-MW4JN-9IQ6A-IS6LQ",
            "V5L26-AJ6LQ-Z95KP-ENR7B-4DEUY",
            "NXS8C-QZ7MR-Z9EUY-8H2HL-2BCSW",
            "LVGW1-6F1GK-4DJZ4-9IVBF-S2K15",
            "S2EUY-GQM37-7GT9D-R1VBF-DMVBF",
            "CLYEI-IS8NS-S2EUY-FPN48-AJ3IM",
            "W61GK-PY9PT-MWL26-FPP59-HRUAE",
            "1AVBF-MWYEi-7GiY3-BK2HL-ENGW1",
            "iSEUY-8HZFJ-1A4JN-HR2HL-4D8NS",
            "7GUAE-U4EUY-V5DTX-8HZFJ-2BT9D",
            "KUHX2-KUHX2-KUHX2-KUHX2-DMM37",
            "LVZFJ-S22HL-KU4JN-DMWCG-1AGW1",
            "GQEUY-NXIY3-U48NS-DMFVZ-GQM37",
            "3CCSW-2B3IM-4D1GK-1A3IM-6F3IM",
            "W64JN-MW8NS-V5WCG-FP7MR-JTM37",
            "U4VBF-2BS8C-Y8IY3-6FEUY-7GK15",
            "JTQ6A-FP6LQ-JT2HL-9IIY3-T3JZ4",
            "MWBRV-KUDTX-X7VBF-IS7MR-MW6LQ",
            "1AUAE-1A2HL-1A7MR-V51GK-W6IY3",
            "KUHX2-KUHX2-KUHX2-KUHX2-KUHX2",
            "PYXDH-T38NS-R1XDH-LVCSW-1AJZ4",
            "V56LQ-KU5KP-2B3iM-2BP59-PYVBF",
            "iSCSW-6F2HL-U4JZ4-7G7MR-QZAQU",
            "1AN48-R1iY3-HRFVZ-8HGW1-5EP59",
        };

        /// <summary>
        /// Both sides are normalized before comparing, so list entries with dashes or mixed case
        /// match any typed form; the list is scanned linearly.
        /// </summary>
        private static bool isPiratedKey(string regKey)
        {
            foreach (var k in PirateKeyList)
                if (RegKeyDataStringWithRawString(k) == RegKeyDataStringWithRawString(regKey))
                    return true;

            return false;
        }

        /// <summary>
        /// The key is uppercased, then Base64-encoded from its ASCII bytes; a non-ASCII character
        /// becomes '?' before encoding.
        /// </summary>
        public static string EncodeTo64(string toEncode)
        {
            toEncode = toEncode.ToUpper();

            byte[] toEncodeAsBytes
                  = System.Text.Encoding.ASCII.GetBytes(toEncode);
            string returnValue
                  = System.Convert.ToBase64String(toEncodeAsBytes);
            return returnValue;
        }

        /// <summary>
        /// Builds the query string from a two-letter code per key type, the running assembly's
        /// version and the encoded key; any unlisted type maps to "ER".
        /// </summary>
        public static string utmString(IERegistrationKeyType keyType, string key)
        {
            string keyProfile = null;
            switch (keyType)
            {
                case IERegistrationKeyType.Selmelin:
                    keyProfile = "MP";
                    break;
                case IERegistrationKeyType.NextEdge:
                    keyProfile = "NE";
                    break;
                case IERegistrationKeyType.ReLaunch:
                    keyProfile = "RL";
                    break;
                case IERegistrationKeyType.Pirate:
                    keyProfile = "PB";
                    break;
                default:
                    keyProfile = "ER";
                    break;
            }

            var encd = EncodeTo64(key);

            return "?utm_source=iExplorer%28PC%29&utm_medium=App+Registration+Complete&utm_campaign=iExplorer%28PC%29+" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() + "&utm_content=" + keyProfile + "&k=" + encd + "&utm_nooverride=1";
        }

        /// <summary>
        /// Expects the normalized 25-character key. Each group of five is converted to numbers and
        /// checked with isValidRegSegment; the first failing group rejects the key.
        /// </summary>
        private static bool IsValidRegKeyForType(string regKey, IERegistrationKeyType keyType)
        {
            //test segments of 5
            for (int char5Index = 0; char5Index < 5; char5Index++)
            {
                int[] valList = new int[5];
                for (int i = 0; i < 5; i++)
                {
                    int cIndex = i + char5Index * 5;
                    char c = regKey[cIndex];
                    // 'o' has no mapping in regLettersToNums and would reach Int32.Parse and
                    // throw, so it is rejected here first.
                    if (c == 'o')
                        return false;
                    valList[i] = regLettersToNums(c);
                }

                if (!isValidRegSegment(valList, keyType))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Checks run in order: length, blocked list, then types 0, 1 and 2. The first type whose
        /// rules all five groups meet is returned.
        /// </summary>
        private static IERegistrationKeyType CheckRegKeyOf25Chars(string regKey)
        {
            if (regKey == null)
                return IERegistrationKeyType.Invalid;

            if (regKey.Length != 25)
                return IERegistrationKeyType.Invalid;

            if (isPiratedKey(regKey))
                return IERegistrationKeyType.Pirate;

            //String should original key string length of 25, without delimeters (at this time - '-'). 
            //To check that it is valid, we strip out delimeters, and break the string into groups of 5.
            //Within each group of 5 we convert letters to their appropriate numbers and use simple
            //algorithms to see if each pair of numbers has the necessary consistencies 
            for (IERegistrationKeyType i = 0; i < IERegistrationKeyType.Pirate; i++)
            {
                if (IsValidRegKeyForType(regKey, i))
                {
                    return i;
                }
            }

            return IERegistrationKeyType.Invalid;
        }

        /// <summary>
        /// Wraps a value into 1..34 by repeated steps of 34: 40 becomes 6, 0 becomes 34, and 34
        /// stays 34.
        /// </summary>
        private static int convertTo1thru34Value(int val)
        {
            while (val > 34)
                val -= 34;

            while (val < 1)
                val += 34;

            return val;
        }

        /// <summary>
        /// Per group, the second value must equal the first plus 9, the fourth the third plus 15,
        /// and the fifth the third plus 19 plus the type number, each wrapped. The digit 0 maps to
        /// 0, which no wrapped value equals, so it can't pass in those positions.
        /// </summary>
        private static bool isValidRegSegment(int[] segment, IERegistrationKeyType keyType)
        {
            return convertTo1thru34Value(segment[0] + 9) ==  segment[1]
            && convertTo1thru34Value(segment[2] + 15) == segment[3]
            && convertTo1thru34Value(segment[2] + 19 + (int)keyType) == segment[4];
        }

        /// <summary>
        /// Digits map to 0 to 9 through Int32.Parse, and letters a to z except o map to 10 to 34 in
        /// order.
        /// </summary>
        private static int regLettersToNums(char c)
        {
            var ch = c.ToString().ToLower();

            switch (ch)
            {
                case "a": return 10;
                case "b": return 11;
                case "c": return 12;
                case "d": return 13;
                case "e": return 14;
                case "f": return 15;
                case "g": return 16;
                case "h": return 17;
                case "i": return 18;
                case "j": return 19;
                case "k": return 20;
                case "l": return 21;
                case "m": return 22;
                case "n": return 23;
                case "p": return 24; //no "o"
                case "q": return 25;
                case "r": return 26;
                case "s": return 27;
                case "t": return 28;
                case "u": return 29;
                case "v": return 30;
                case "w": return 31;
                case "x": return 32;
                case "y": return 33;
                case "z": return 34;
                default: return Int32.Parse(ch);
            }
        }
    }
}
