using System;
using System.Windows.Forms;
using System.Globalization;
using System.Threading;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Resources;

namespace BriviTor {
    ///<summary>Updater class, used in first start to check version and in setup to check version</summary>    
    public class Updater : System.Windows.Forms.Form {
        public bool shouldCloseProgram = false;
        public bool b_updateAvailable = false;
        private string downloadURL;
        private string newVersionNumStr;
        private bool updateCheckFailed = false;
        private System.ComponentModel.IContainer components = null;
        internal System.Windows.Forms.CheckBox CheckBox1;
        internal System.Windows.Forms.PictureBox PictureBox1;
        internal System.Windows.Forms.TextBox TextBox1;
        internal System.Windows.Forms.Button btn_cancel;
        internal System.Windows.Forms.Button btn_downloadNow;
        internal System.Windows.Forms.Button btn_skipVersion;
        internal System.Windows.Forms.TextBox TextBox2;
        internal System.Windows.Forms.Label Label1;

        private void CheckBox1_CheckedChanged(object sender, System.EventArgs e)
        {
            Properties.Settings.Default.checkForUpdatesOnStart = CheckBox1.Checked;
            Properties.Settings.Default.Save();
        }

        public bool shouldCheckForUpdatesOnStart()
        {
            return Properties.Settings.Default.checkForUpdatesOnStart;
        }

        /// <summary>
        /// Manual check updates function
        /// </summary>
        /// <param name="upgradeURL">the address of the update file</param>
        /// <returns>true if update is available</returns>        
        public bool manualUpdateCheck(string upgradeURL)
        {
            // Set current culture
            Thread.CurrentThread.CurrentCulture = Application.CurrentCulture;
            Thread.CurrentThread.CurrentUICulture = Application.CurrentCulture;
            // Reset the skip version in order to get the update
            Properties.Settings.Default.skipVersionNumber = "0.0.0.0";
            Properties.Settings.Default.Save();
            b_updateAvailable = false;
            checkUrlForUpdate(upgradeURL);
            if (updateCheckFailed)
            {
                System.Windows.Forms.MessageBox.Show(LocalizedResources.txtErrorDownloadingFileUpdate);
            }
            else if (!b_updateAvailable)
            {
                System.Windows.Forms.MessageBox.Show(string.Format(LocalizedResources.txtVersionIsUpToDate, Application.ProductVersion.ToString(), Application.ProductName));
            }
            return b_updateAvailable;
        }

        /// <summary>
        /// The function checks if there is a new version of the application
        /// </summary>
        /// <param name="upgradeURL">the url to the update file</param>
        /// <returns>true if there is a new update avilable</returns>        
        public static bool newerVersionIsAvailable(string upgradeURL)
        {
            bool bRVal = false;
            // Read update file and find version information to verify
            try
            {
                System.Net.WebClient wUpdate = new System.Net.WebClient();
                System.IO.Stream strmUpdate = wUpdate.OpenRead(upgradeURL);
                System.IO.StreamReader srUpdate = new System.IO.StreamReader(strmUpdate);
                string newestVersion = srUpdate.ReadLine();
                string downloadURL = srUpdate.ReadLine();
                bRVal = isNewerThanCurrent(newestVersion);
                srUpdate.Close();
                strmUpdate.Close();
            }
            catch (Exception exp)
            {
                Console.WriteLine("{0} Exception caught.", exp);
            }
            return bRVal;
        }

        /// <summary>Compares the given version with the application version, numerically when both can be parsed</summary>
        private static bool isNewerThanCurrent(string newestVersion)
        {
            Version current, newest;
            if (Version.TryParse(Application.ProductVersion, out current) && Version.TryParse(newestVersion, out newest))
                return current < newest;
            return Application.ProductVersion.CompareTo(newestVersion) < 0;
        }

        /// <summary>Factory method, use this to create a new instance of this class
        ///(I was trying to follow some sort of convention)</summary>
        public static Updater New()
        {
            Updater UpdaterForm = new Updater();
            // return the results to the caller
            return UpdaterForm;
        }

        /// <summary>The function reads the upgrade file and checks the file version 
        /// with the application assembly version. Update is offered ONLY if the file version is NEWER
        /// The update file has this format:
        /// XX.XX.XX.XX newest version
        /// DOWNLOAD_ADDRESS 
        /// Ubdate Information 
        ///</summary>
        ///<param name="upgradeURL">the update file url</param>
        public void checkUrlForUpdate(string upgradeURL)
        {
            // Set current culture
            Thread.CurrentThread.CurrentCulture = Application.CurrentCulture;
            Thread.CurrentThread.CurrentUICulture = Application.CurrentCulture;
            bool updateAvailable = false;
            updateCheckFailed = false;
            // Read update file and find version information to verify
            try
            {
                System.Net.WebClient wUpdate = new System.Net.WebClient();
                System.IO.Stream strmUpdate = wUpdate.OpenRead(upgradeURL);
                System.IO.StreamReader srUpdate = new System.IO.StreamReader(strmUpdate);
                string newestVersion = srUpdate.ReadLine();
                newVersionNumStr = newestVersion;
                // check for a version which the user has chosen to skip in the past
                if (Properties.Settings.Default.skipVersionNumber == newVersionNumStr)
                    return;
                downloadURL = srUpdate.ReadLine();
                if (downloadURL != null)
                    btn_downloadNow.Visible = (downloadURL.Length > 0);
                if (isNewerThanCurrent(newestVersion))
                {
                    TextBox1.Text = srUpdate.ReadToEnd();
                    updateAvailable = true;
                }
                srUpdate.Close();
                strmUpdate.Close();
                b_updateAvailable = updateAvailable;
                if (updateAvailable)
                {
                    TextBox2.Text = string.Format(LocalizedResources.txtNewVersionIsAvailableMsg, Application.ProductName, Application.ProductVersion.ToString(), newVersionNumStr);
                    this.ShowDialog();
                }
            }
            catch (Exception exp)
            {
                updateCheckFailed = true;
                Console.WriteLine("{0} Exception caught.", exp);
            }
        }

        private void Cancel_Button_Click(object sender, System.EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void btnDownloadNow_Click(object sender, System.EventArgs e)
        {
            Downloader downloader = new Downloader();
            downloader.Show();
            shouldCloseProgram = downloader.downloadAndInstallURL(downloadURL);
            Close();
        }

        private void Updater_Shown(object sender, System.EventArgs e)
        {
            this.Text = Application.ProductName + " " + LocalizedResources.txtUpdater;
        }

        private void btn_skipVersion_Click(object sender, System.EventArgs e)
        {
            Properties.Settings.Default.skipVersionNumber = newVersionNumStr;
            Properties.Settings.Default.Save();
            this.DialogResult = DialogResult.Cancel;
            Close();
        }
        #region Windows Form Designer generated code

        public Updater()
        {
            InitializeComponent();
            // The box shows the remembered choice, not the designer's default.
            CheckBox1.Checked = Properties.Settings.Default.checkForUpdatesOnStart;
        }

        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components !=null)
                    components.Dispose();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Updater));
            this.CheckBox1 = new System.Windows.Forms.CheckBox();
            this.PictureBox1 = new System.Windows.Forms.PictureBox();
            this.TextBox1 = new System.Windows.Forms.TextBox();
            this.btn_downloadNow = new System.Windows.Forms.Button();
            this.btn_cancel = new System.Windows.Forms.Button();
            this.btn_skipVersion = new System.Windows.Forms.Button();
            this.TextBox2 = new System.Windows.Forms.TextBox();
            this.Label1 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.PictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // CheckBox1
            // 
            resources.ApplyResources(this.CheckBox1, "CheckBox1");
            this.CheckBox1.Checked = true;
            this.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked;
            this.CheckBox1.Name = "CheckBox1";
            this.CheckBox1.UseVisualStyleBackColor = true;
            this.CheckBox1.CheckedChanged += new System.EventHandler(this.CheckBox1_CheckedChanged);
            // 
            // PictureBox1
            // 
            resources.ApplyResources(this.PictureBox1, "PictureBox1");
            this.PictureBox1.Name = "PictureBox1";
            this.PictureBox1.TabStop = false;
            // 
            // TextBox1
            // 
            this.TextBox1.BackColor = System.Drawing.SystemColors.Control;
            resources.ApplyResources(this.TextBox1, "TextBox1");
            this.TextBox1.Name = "TextBox1";
            this.TextBox1.ReadOnly = true;
            // 
            // btn_cancel
            // 
            this.btn_cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.btn_cancel, "btn_cancel");
            this.btn_cancel.Name = "btn_cancel";
            this.btn_cancel.Click += new System.EventHandler(this.Cancel_Button_Click);
            // 
            // btn_downloadNow
            // 
            resources.ApplyResources(this.btn_downloadNow, "btn_downloadNow");
            this.btn_downloadNow.Name = "btn_downloadNow";
            this.btn_downloadNow.Click += new System.EventHandler(this.btnDownloadNow_Click);
            // 
            // btn_skipVersion
            // 
            resources.ApplyResources(this.btn_skipVersion, "btn_skipVersion");
            this.btn_skipVersion.Name = "btn_skipVersion";
            this.btn_skipVersion.Click += new System.EventHandler(this.btn_skipVersion_Click);
            // 
            // TextBox2
            // 
            this.TextBox2.BackColor = System.Drawing.SystemColors.Control;
            this.TextBox2.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.TextBox2, "TextBox2");
            this.TextBox2.Name = "TextBox2";
            this.TextBox2.ReadOnly = true;
            // 
            // Label1
            // 
            resources.ApplyResources(this.Label1, "Label1");
            this.Label1.Name = "Label1";
            // 
            // Updater
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.Label1);
            this.Controls.Add(this.TextBox2);
            this.Controls.Add(this.CheckBox1);
            this.Controls.Add(this.PictureBox1);
            this.Controls.Add(this.TextBox1);
            this.Controls.Add(this.btn_cancel);
            this.Controls.Add(this.btn_downloadNow);
            this.Controls.Add(this.btn_skipVersion);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "Updater";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.TopMost = true;
            this.Shown += new System.EventHandler(this.Updater_Shown);
            ((System.ComponentModel.ISupportInitialize)(this.PictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
    /// <summary>Localized resources</summary>  
    [GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [DebuggerNonUserCodeAttribute()]
    internal class LocalizedResources
    {

        private static ResourceManager resourceMan;

        private static CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal LocalizedResources()
        {
        }

        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        internal static ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    ResourceManager temp = new ResourceManager("BriviTor.LocalizedResources", typeof(LocalizedResources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        internal static CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        /// <summary>Looks up a localized string similar to Downloader</summary>  
        /// <returns>A string</returns>  
        internal static string txtDownloader
        {
            get
            {
                return ResourceManager.GetString("txtDownloader", resourceCulture);
            }
        }

        /// <summary>Looks up a localized string similar to Failed downloading update file.Check internet connection!</summary>  
        /// <returns>A string</returns>  
        internal static string txtErrorDownloadingFileUpdate
        {
            get
            {
                return ResourceManager.GetString("txtErrorDownloadingFileUpdate", resourceCulture);
            }
        }

        /// <summary>Looks up a localized string similar to Failed to extract update! Maybe a file is not accesible! Close the program and try again!</summary>  
        /// <returns>A string</returns>  
        internal static string txtErrorExtractingUpdate
        {
            get
            {
                return ResourceManager.GetString("txtErrorExtractingUpdate", resourceCulture);
            }
        }

        /// <summary>Looks up a localized string similar to Unable to save Updated Version</summary>  
        /// <returns>A string</returns>  
        internal static string txtErrorSavingUpdatedVersion
        {
            get
            {
                return ResourceManager.GetString("txtErrorSavingUpdatedVersion", resourceCulture);
            }
        }

        /// <summary>Looks up a localized string similar to Extracting... please wait</summary>  
        /// <returns>A string</returns>  
        internal static string txtExtractingPleaseWait
        {
            get
            {
                return ResourceManager.GetString("txtExtractingPleaseWait", resourceCulture);
            }
        }

        /// <summary>Looks up a localized string similar to New version of {0} (version :{1}) has been released. You are using the previous version!
        ///
        ///Version {2} is the current version.</summary>  
        /// <returns>A string</returns>  
        internal static string txtNewVersionIsAvailableMsg
        {
            get
            {
                return ResourceManager.GetString("txtNewVersionIsAvailableMsg", resourceCulture);
            }
        }

        /// <summary>Looks up a localized string similar to  Updater</summary>  
        /// <returns>A string</returns>  
        internal static string txtUpdater
        {
            get
            {
                return ResourceManager.GetString("txtUpdater", resourceCulture);
            }
        }

        /// <summary>Looks up a localized string similar to Version: {0} of {1} is up to date</summary>  
        /// <returns>A string</returns>  
        internal static string txtVersionIsUpToDate
        {
            get
            {
                return ResourceManager.GetString("txtVersionIsUpToDate", resourceCulture);
            }
        }
    }
}
