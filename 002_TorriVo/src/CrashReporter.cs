/*
 * Builds a top-most crash dialog that shows machine details, the chain of exceptions, the stack
 * trace and the LogViewer event log, then, on Send, writes them all to a text file and posts that
 * file and some system fields to BugReportURI as a multipart form. spawnCrashDialog fills the
 * dialog's lists and text boxes and fixes the log file's path in strErrorLog; CreateErrorLog then
 * rebuilds the file from those same controls, and SendBugReport uploads it, so a dialog must be
 * filled before Send. When upgradeURLStr was set through SpawnCrashDialog, showing the dialog
 * starts a worker thread that checks for a newer version and hands its result back to the UI
 * thread. Closing the dialog with the restart box ticked restarts the application.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Diagnostics;
using System.Drawing;
using System.Reflection;
using System.IO;
using System.Runtime.InteropServices;
using System.Net;
using System.Text;
using System.Threading;

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using Microsoft.VisualBasic.MyServices;


using BriviTor;

namespace TorriVo
{
    public partial class CrashReporter : Form
    {
        /// <summary>
        /// Static, so it is shared by every instance; only SpawnCrashDialog sets it, and
        /// CrashReporter_Shown skips the update check while it is null.
        /// </summary>
        private static String upgradeURLStr;


        /// <summary>Where Send uploads the report; a caller may point it at another report server.</summary>
        public static String BugReportURI = "http://www.crashreports.example/crashreportform.php";
        /// <summary>
        /// Taken from the current directory when the form is constructed, so a later change of
        /// working directory does not move the log folder.
        /// </summary>
        private readonly String ErrorDirectory = Path.Combine(Environment.CurrentDirectory, "Errors");
        private String strErrorLog = "";
        /// <summary>
        /// Backing field for SharedInstance; stays null until the property is first read.
        /// </summary>
        private static CrashReporter sharedInstanceObject = null;

        /// <summary>
        /// Creates the dialog on first access with the parameterless constructor and returns that
        /// same object on every later access.
        /// </summary>
        public static CrashReporter SharedInstance
        {
            get
            {
                if (sharedInstanceObject == null)
                {
                    sharedInstanceObject = new CrashReporter();
                }

                return sharedInstanceObject;
            }
        }

        #region Constructors
        //--------------------------------------------------------------------------
        public CrashReporter(int consoleOutputLevel)
        {
            InitializeComponent();
            // The level is written to a static on LogViewer, so it affects logging everywhere, not
            // just this dialog.
            LogViewer.consoleOutputLevel = consoleOutputLevel;
        }
        //--------------------------------------------------------------------------
        public CrashReporter()
        {
            InitializeComponent();
            // The parameterless form sets the same static LogViewer level to -1.
            LogViewer.consoleOutputLevel = -1;
        }
        //--------------------------------------------------------------------------
        /// <summary>A dialog filled from the exception, to be shown by the caller. Takes an Object, as
        /// UnhandledExceptionEventArgs.ExceptionObject is, so that a Visual Basic handler's call is not ambiguous.</summary>
        public CrashReporter(Object exception) : this()
        {
            // The cast throws InvalidCastException if the object is not an Exception.
            spawnCrashDialog((Exception)exception);
        }
        #endregion

        #region Spawn Methods
        //--------------------------------------------------------------------------
        private void spawnCrashDialog(Exception e)
        {
            // labelInfo's designer text serves as the format string, with {0} replaced by the
            // product name; a second fill of the same instance finds no placeholder left and keeps
            // the text.
            labelInfo.Text = String.Format(labelInfo.Text, Application.ProductName);

            // The form icon and the picture box both use the system error icon.
            this.Icon = SystemIcons.Error;
            pictureBoxErr.Image = SystemIcons.Error.ToBitmap();

 
            // Date this program (assembly) was compiled
            System.DateTime buildDate = new System.DateTime(2000, 1, 1).AddDays(Assembly.GetExecutingAssembly().GetName().Version.Build);
            // The build date is January 1, 2000 plus as many days as the assembly version's Build
            // number, so a build number of 0 shows that day itself.
            String strBuildDate = buildDate.ToShortDateString();

            // How much processor time CPU has used just in our program
            System.TimeSpan processorTime = System.Diagnostics.Process.GetCurrentProcess().TotalProcessorTime;

            // Disk Info
            System.IO.DriveInfo MyDriveInfo = new DriveInfo(System.IO.Directory.GetDirectoryRoot(Application.ExecutablePath));

            // Each call appends rows to both lists; rows from an earlier fill of the same instance
            // stay in place.
            lv_General.Items.Add(new ListViewItem(new String[] { "Current Date/Time", System.DateTime.Now.ToString() }));
            lv_General.Items.Add(new ListViewItem(new String[] { "Exec. Date/Time", System.Diagnostics.Process.GetCurrentProcess().StartTime.ToString() }));
            lv_General.Items.Add(new ListViewItem(new String[] { "Build Date", strBuildDate }));
            
            lv_General.Items.Add(new ListViewItem(new String[] { "OS", Environment.OSVersion.VersionString }));
            lv_General.Items.Add(new ListViewItem(new String[] {
			"Language",
			Application.CurrentInputLanguage.LayoutName
		}));
            // GetTickCount gives milliseconds as an unsigned 32-bit value, divided as decimals and
            // floored per unit; 90061000 ms gives 90061000/86400000 = 1 day, 25.02 % 24 = 1 hour,
            // 1501.02 % 60 = 1 minute and 90061 % 60 = 1 second. The counter wraps after 2^32 ms,
            // about 49.7 days.
            lv_General.Items.Add(new ListViewItem(new String[] {
			"System Uptime",
			String.Format("{0} Days {1} Hours {2} Mins {3} Secs", Math.Floor((GetTickCount() / 86400000m)), Math.Floor((GetTickCount() / 3600000m) % 24), Math.Floor((GetTickCount() / 60000m) % 60), Math.Floor((GetTickCount() / 1000m) % 60))
		}));
            // Values come from the process's total processor time read above, not from wall-clock
            // time since start; 3723 seconds of CPU time shows as 1 hours 2 mins 3 secs.
            lv_General.Items.Add(new ListViewItem(new String[] {
			"Program Uptime",
			String.Format("{0} hours {1} mins {2} secs", Math.Floor(processorTime.TotalHours), processorTime.Minutes, processorTime.Seconds)
		}));
            lv_General.Items.Add(new ListViewItem(new String[] {
			"PID",
			System.Diagnostics.Process.GetCurrentProcess().Id.ToString()
		}));
            lv_General.Items.Add(new ListViewItem(new String[] {
			"Thread Count",
			System.Diagnostics.Process.GetCurrentProcess().Threads.Count.ToString()
		}));
            lv_General.Items.Add(new ListViewItem(new String[] {
			"Thread Id",
			System.Threading.Thread.CurrentThread.ManagedThreadId.ToString()
		}));
			
			//------------------------------------------
			lv_General.Items.Add(new ListViewItem(new String[] {
			"Executable",
			Application.ExecutablePath
		}));
            lv_General.Items.Add(new ListViewItem(new String[] {
			"Process Name",
			Process.GetCurrentProcess().ProcessName
		}));
            lv_General.Items.Add(new ListViewItem(new String[] {
			"Version",
			Application.ProductVersion
			}));
            lv_General.Items.Add(new ListViewItem(new String[] {
			"CLR Version",
			Environment.Version.ToString()
		}));

                //Exception
        Exception exp = e;
                // i numbers each level of the exception chain, 0 for the outermost, so rows of an
                // inner exception read Type #1, Message #1 and so on.
                int i = 0;
        while (exp != null)
                {
                    this.lv_Exception.Items.Add(new ListViewItem(new String[] { "Type #" + i.ToString(), exp.GetType().ToString() }));
                    // Message, Source and HelpLink get a row only when they are non-empty; the
                    // type row is always written.
                    if (!String.IsNullOrEmpty(exp.Message))
                    this.lv_Exception.Items.Add(new ListViewItem(new String[] { "Message #" + i.ToString(), exp.Message }));
                                    if (!String.IsNullOrEmpty(exp.Source))
                this.lv_Exception.Items.Add(new ListViewItem(new String[] { "Source #" + i.ToString(), exp.Source}));
                            if (!String.IsNullOrEmpty(exp.HelpLink))
                this.lv_Exception.Items.Add(new ListViewItem(new String[] { "Help Link #" + i.ToString(), exp.HelpLink }));
            if (exp.TargetSite != null)
                this.lv_Exception.Items.Add(new ListViewItem(new String[] { "Target Site #" + i.ToString(), exp.TargetSite.ToString() }));
            if (exp.Data != null)
                    {
                        // Each entry of the exception's Data dictionary becomes its own row, all
                        // under the same level number.
                        foreach (DictionaryEntry entry in exp.Data)
                    {
                        this.lv_Exception.Items.Add(new ListViewItem(new String[] { "Dictionary Entry #" + i.ToString(), String.Format("Key: {0} Value: {1}", entry.Key, entry.Value) }));
                    }
                }
                // Walks down InnerException until null, so every nested exception is listed.
                exp = exp.InnerException;
                i++;
            }

            // Sizing the columns to their content happens after all rows are added.
            lv_General.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent);
            lv_Exception.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent);

            //Stack Trace
            textBoxStackTrace.Text = e.StackTrace;
            // The event log text is appended, so it follows anything already in the box.
            textBoxEventLog.AppendText(LogViewer.SharedInstance.EventLogText());

            // The log name comes from the fill time down to the second, such as a fill at 14:05:09
            // ending in _140509.txt; two fills within the same second share one file name.
            strErrorLog = Path.Combine(ErrorDirectory, String.Format("{0:yyyy}_{0:MM}_{0:dd}_{0:HH}{0:mm}{0:ss}.txt", System.DateTime.Now));
                     
        }
        //--------------------------------------------------------------------------
        public static void SpawnCrashDialog(Exception e, String upgradeURL)
        {
            // Must be set before the dialog is shown, because CrashReporter_Shown reads it to
            // decide whether to check for updates.
            upgradeURLStr = upgradeURL;
            // Only fills the shared dialog; the caller still has to show it.
            SharedInstance.spawnCrashDialog(e);
        }
        #endregion

        //--------------------------------------------------------------------------
        private void buttonSend_Click(System.Object sender, System.EventArgs e)
        {
            // The button is disabled while the log is written and sent, so the handler cannot
            // start twice.
            buttonSend.Text = LocalizedResources.txtSending;
            buttonSend.Enabled = false;

            // The log file must exist before the upload, since SendBugReport opens it by path.
            if (CreateErrorLog())
            {
                bool success = SendBugReport();

                if (!success)
                    {
                        MessageBox.Show(this, LocalizedResources.txtErrorBugReportCouldNotBeSent, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    else
                    {
                        MessageBox.Show(this, LocalizedResources.txtMsgBugReportSentSuccessfully, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            	else
            {
                MessageBox.Show(this, LocalizedResources.txtErrorReportCouldNotBeCreatedMsg, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error);
                // On this path the button stays disabled with its sending text and the dialog
                // stays open.
                return;
            
            }
            
            buttonSend.Text = LocalizedResources.txtBtnSendReport;
            buttonSend.Enabled = true;

            // Closing raises FormClosed, where the restart box is checked.
            Close();
        }

        /// <summary>
        /// Builds the whole multipart body in memory first, so that ContentLength can be set before
        /// the request stream is opened. Form fields come first, then the file as a part named
        /// crashLog, then the closing boundary. Network and HTTP errors from GetRequestStream or
        /// GetResponse are not caught here and reach the caller.
        /// </summary>
        public static void UploadFilesToRemoteUrl(String url, String file, Dictionary<string,object> dict)
        {
            // The boundary ends in the current tick count in hex, which makes a clash with the
            // body's contents unlikely.
            var boundary = "----------------------------" + System.DateTime.Now.Ticks.ToString("x");
            
            HttpWebRequest webrequest = (HttpWebRequest)WebRequest.Create(url);
            
            webrequest.ContentType = "multipart/form-data; boundary=" + boundary;
            
            webrequest.Method = "POST";
            webrequest.KeepAlive = true;
            webrequest.Credentials = System.Net.CredentialCache.DefaultCredentials;
            webrequest.UserAgent = "SFBCrashReporter";
            
            System.IO.Stream rs = new System.IO.MemoryStream();
            
            // Write the boundary.
            byte[] start = System.Text.Encoding.ASCII.GetBytes(String.Format("\r\n--{0}\r\n", boundary));
            
            // The doubled braces survive this first Format as {0} and {1}, leaving a template that
            // the loop fills with each key and value.
            string postTemplate = String.Format("\r\n--{0}\r\nContent-Disposition: form-data; name=\"{{0}}\";\r\n\r\n{{1}}", boundary);
            // Each field part starts with a CRLF and the boundary line; values are written with
            // their ToString text in UTF-8.
            foreach (string key in dict.Keys)
            {
                string postData = string.Format(postTemplate, key, dict[key]);
                byte[] bytes = System.Text.Encoding.UTF8.GetBytes(postData);
                rs.Write(bytes, 0, bytes.Length);
            }
            
            // The file part gets the same opening boundary line as the field parts.
            rs.Write(start, 0, start.Length);
            
            // The filename sent to the server is the path exactly as passed in.
            string headerTemplate = string.Format("Content-Disposition: form-data; name=\"{0}\"; filename=\"{1}\"\r\n Content-Type: application/octet-stream\r\n\r\n", "crashLog", file);
            
            byte[] headerbytes = System.Text.Encoding.UTF8.GetBytes(headerTemplate);
            
            rs.Write(headerbytes, 0, headerbytes.Length);
            
            
            // Write the file data to the stream.
            System.IO.FileStream fileStream = new System.IO.FileStream(file, System.IO.FileMode.Open, System.IO.FileAccess.Read);
            
            byte[] buffer = new Byte[1024];
            int bytesRead = 0;
            // Copies the file in 1024-byte chunks until Read returns 0.
            while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) != 0)
            {
                rs.Write(buffer, 0, bytesRead);
            }
            // The closing boundary has two trailing dashes, which ends the multipart body.
            byte[] trailer = System.Text.Encoding.ASCII.GetBytes(String.Format("\r\n--{0}--\r\n", boundary));
            rs.Write(trailer, 0, trailer.Length);
            fileStream.Close();
            
            // The length must be set before GetRequestStream is called.
            webrequest.ContentLength = rs.Length;
            
            // Write all the data to the request.
            System.IO.Stream requestStream = webrequest.GetRequestStream();

            // Rewinds the memory stream so the whole body is read back from its start.
            rs.Position = 0;

            byte[] buf = new Byte[rs.Length];
            rs.Read(buf, 0, buf.Length); //Read from the memorystream            
            rs.Close();

            requestStream.Write(buf, 0, buf.Length);
            requestStream.Close();


            // Send the file to the remote url.
            WebResponse webResponse = webrequest.GetResponse();
            
            System.IO.Stream stream2 = webResponse.GetResponseStream();
            System.IO.StreamReader reader2 = new System.IO.StreamReader(stream2);
            // The response body is read to the end and discarded; only whether the request threw
            // matters to the caller.
            reader2.ReadToEnd();
            webResponse.Close();
            webrequest = null;
            webResponse = null;
        }

        /// <summary>
        /// Collects application and machine fields, uploads them with the log file at strErrorLog,
        /// and returns whether the upload finished without an exception.
        /// </summary>
        private bool SendBugReport()
        {

            String logPath = strErrorLog;

            Dictionary<string,object> dict = new Dictionary<string,object>();

            Microsoft.VisualBasic.Devices.ComputerInfo myComputerInfo = new Microsoft.VisualBasic.Devices.ComputerInfo();

            dict.Add("applicationName", Application.ProductName);
            dict.Add("applicationShortVersion", Application.ProductVersion.ToString());
            dict.Add("date",System.DateTime.Today.ToString());
            dict.Add("systemInformationIncluded", "true");
            dict.Add("physicalMemoryString", myComputerInfo.TotalPhysicalMemory.ToString());
            dict.Add("systemBuildVersion", myComputerInfo.OSVersion.ToString() + " clr-" + System.Environment.Version.ToString());
            dict.Add("systemVersion", myComputerInfo.OSFullName.ToString());
            dict.Add("machine", System.Environment.MachineName);
            dict.Add("numberOfCPUs", Environment.ProcessorCount.ToString());
            
            bool success;
            
            try
            {
                // Errors from opening the log file or from the network are caught here alike; each
                // is logged through LogViewer at level 0 and reported as false.
                UploadFilesToRemoteUrl(BugReportURI, logPath, dict);
                success= true;
            }
            catch (Exception exc)
            {
                LogViewer.LogEvent(0, exc.ToString());
                success= false;
            }
            return success;

        }
        #region Create Error Log
        /// <returns>true: successful
        /// false: otherwise</returns>
        private bool CreateErrorLog()
        {
            // To create crash log
			//	if the error log creation is made by several thread at same very close time it can result in an exception because the directory has been made by another thread simultaneously
            try
            {
                // Creates the Errors folder when it is missing; a failure shows the folder and
                // exception text and stops before any file is written.
                if (!System.IO.Directory.Exists(ErrorDirectory))
                {
                    System.IO.Directory.CreateDirectory(ErrorDirectory);
                }
            }
            catch (Exception exp)
            {
                MessageBox.Show(LocalizedResources.txtErrorMsgUnableToCreateCrashLogFile + "  \r\n\r\n" + ErrorDirectory.ToString() + "\r\n\r\n Error code = " + exp.ToString());
                return false;
            }

            try
            {
                // File.CreateText overwrites a file already at strErrorLog.
                StreamWriter streamWriter = File.CreateText(strErrorLog);
				
				//------------------------------------------
				if (!textBoxUserName.Text.Equals(""))
                    streamWriter.WriteLine("User's name: {0}",textBoxUserName.Text);
                if (!textBoxUserEmail.Text.Equals(""))
                    streamWriter.WriteLine("User's email: {0}", textBoxUserEmail.Text);
                if (!textBoxUserReport.Text.Equals(""))
                    streamWriter.WriteLine("User's comment: {0}", textBoxUserReport.Text);
                // Rows are written as key: value in the same order as the General list, then the
                // Exception list, each group followed by a blank line.
                for (int i = 0;i < lv_General.Items.Count ;i++)
                    {
                        String key = lv_General.Items[i].SubItems[0].Text;
                        String value = lv_General.Items[i].SubItems[1].Text;
                        streamWriter.WriteLine(String.Format("{0}: {1}", key, value));
                    }
                streamWriter.WriteLine();

                for( int i = 0; i < lv_Exception.Items.Count; i++)
                    {
                        String key = lv_Exception.Items[i].SubItems[0].Text;
                        String value = lv_Exception.Items[i].SubItems[1].Text;
                        streamWriter.WriteLine(String.Format("{0}: {1}", key, value));
                    }
                streamWriter.WriteLine();
				
				//------------------------------------------
                streamWriter.WriteLine("Stack Trace:");
                streamWriter.WriteLine(textBoxStackTrace.Text);
                streamWriter.WriteLine();

                streamWriter.WriteLine("Event Log:"); 
                streamWriter.WriteLine(textBoxEventLog.Text);
				
                streamWriter.Close();
            }
            catch (Exception)
            {
                // No message here; buttonSend_Click shows one when this returns false.
                return false;
            }

            return true;
        }
        #endregion

        //--------------------------------------------------------------------------
        private void ErrorDlg_FormClosed(System.Object sender, System.Windows.Forms.FormClosedEventArgs e)
        {
            if (checkBoxRestart.Checked)
            {
                // Application.Restart starts a new instance, and Kill then ends the current
                // process at once so it does not keep running alongside it.
                Application.Restart();
                System.Diagnostics.Process.GetCurrentProcess().Kill();
            }
        }

        //--------------------------------------------------------------------------
        private void buttonDontSend_Click(System.Object sender, System.EventArgs e)
        {
            Close();
        }

        //--------------------------------------------------------------------------
        // check for auto-updates
        //--------------------------------------------------------------------------
        private void startCheckingForUpdates()
        {
            // Runs on the worker thread started in CrashReporter_Shown; the result is kept in a
            // field for the UI-thread step to read.
            upgradeIsAvailable = Updater.newerVersionIsAvailable(upgradeURLStr);
            finishedCheckingForUpdates();
        }

        //--------------------------------------------------------------------------
        private void finishedCheckingForUpdates()
        {
            // Called from the worker thread, so it re-enters itself on the UI thread through
            // Invoke, which blocks the worker until the UI thread has run it.
            if (this.InvokeRequired)
            {
                Invoke(new thisDelVoid(finishedCheckingForUpdates));
            }
            else
            {
                progBar_checkForUpdates.Enabled = false;
                panel_checkForUpdates.Visible = false;
                // When a newer version exists, the user is told, the updater is started for the
                // same URL, and the application exits instead of waiting for a send.
                if (upgradeIsAvailable)
                {
                    MessageBox.Show(string.Format(LocalizedResources.txtMsgUnexpectedErrorButNewerVersionAvailable, Application.ProductName));
                    Updater myUpdater = new Updater();
                    myUpdater.checkUrlForUpdate(upgradeURLStr);
                    Application.Exit();
                }
            }
        }

        /// <summary>
        /// Written on the worker thread before the Invoke and read on the UI thread inside it.
        /// </summary>
        private bool upgradeIsAvailable;
        private delegate void thisDelVoid();


        /// <summary>
        /// When no upgrade URL was given the panel is hidden; otherwise it is shown with a marquee
        /// bar and the check runs off the UI thread so the dialog stays responsive.
        /// </summary>
        private void CrashReporter_Shown(object sender, EventArgs e)
        {
        	if(upgradeURLStr!= null)
            {
                //check for auto-updates
                panel_checkForUpdates.Visible = true;
                progBar_checkForUpdates.Value = 1;
                progBar_checkForUpdates.Enabled = true;
				
            	// A new Thread is a foreground thread by default, so it keeps the process alive
            	// until the check returns.
            	Thread newThread= new Thread(new ThreadStart(startCheckingForUpdates));
            	newThread.Start();
			}
            else
            {
                panel_checkForUpdates.Visible = false;
            }
        }

    }
}
