/*
 * Downloads an update from an address into the temp folder with a progress bar, takes the first
 * .exe out of it when it is a .zip, then closes the form and starts that file.
 * downloadAndInstallURL drives the steps in that order. downloadURL and extractIfNeeded both write
 * through copyWithProgress, and both build their target paths with pathInTempFolder. When a step
 * yields null, downloadAndInstallURL shows its own message, closes the form and returns false,
 * even when downloadURL has already shown the exception.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Windows.Forms;
using ICSharpCode.SharpZipLib.Zip;

namespace BriviTor {
    ///<summary>Downloads the new version offered by the Updater, takes the .exe out of a .zip and starts it</summary>
    public class Downloader : System.Windows.Forms.Form {
        private System.ComponentModel.IContainer components = null;
        internal System.Windows.Forms.Label lbl_DownloadStatus;
        internal System.Windows.Forms.ProgressBar pb_ProgressBar;

        /// <summary>
        /// Downloads the file at the address into the temp folder, extracts the .exe when it is a .zip and starts it
        /// </summary>
        /// <param name="targetURL">the download address from the update file</param>
        /// <returns>true if the program should close to let the update take place</returns>
        public bool downloadAndInstallURL(string targetURL)
        {
            this.Text = Application.ProductName + " " + LocalizedResources.txtDownloader;

            string downloadedFile = downloadURL(targetURL);
            if (downloadedFile == null)
            {
                MessageBox.Show(LocalizedResources.txtErrorDownloadingFileUpdate);
                Close();
                return false;
            }

            string newVersionFile = extractIfNeeded(downloadedFile);
            if (newVersionFile == null)
            {
                MessageBox.Show(LocalizedResources.txtErrorExtractingUpdate);
                Close();
                return false;
            }

            Close();
            Process.Start(newVersionFile);
            return true;
        }

        /// <returns>the path of the downloaded file in the temp folder, null on failure</returns>
        private string downloadURL(string targetURL)
        {
            string[] urlComponents = targetURL.Split('?')[0].Split('/');
            string targetPath = pathInTempFolder(urlComponents[urlComponents.Length - 1]);
            if (targetPath == null)
                return null;
            try
            {
                // FileMode.CreateNew below fails on an existing file, so a file left by an earlier
                // download is deleted first.
                if (File.Exists(targetPath))
                    File.Delete(targetPath);
                WebRequest webRequest = WebRequest.Create(targetURL);
                // The timeout is in milliseconds, so this is two seconds for getting the response.
                webRequest.Timeout = 2000;
                using (WebResponse webResponse = webRequest.GetResponse())
                using (Stream responseStream = webResponse.GetResponseStream())
                using (FileStream fileWriteStream = new FileStream(targetPath, FileMode.CreateNew))
                    copyWithProgress(responseStream, fileWriteStream, webResponse.ContentLength);
            }
            catch (Exception error)
            {
                MessageBox.Show(LocalizedResources.txtErrorSavingUpdatedVersion + "\r\n\r\nError code = " + error.ToString());
                // A partly written file is removed, and a failure to delete it is ignored so that
                // null is still returned.
                try { File.Delete(targetPath); } catch { }
                return null;
            }
            return File.Exists(targetPath) ? targetPath : null;
        }

        /// <returns>the file itself unless it is a .zip, else the first .exe in it, extracted to the temp folder; null if there is none</returns>
        private string extractIfNeeded(string localFile)
        {
            // The extension is lower-cased, so "UPDATE.ZIP" is extracted as well.
            if (Path.GetExtension(localFile).ToLower() != ".zip")
                return localFile;

            lbl_DownloadStatus.Text = LocalizedResources.txtExtractingPleaseWait;
            string exeFilename = null;
            using (ZipInputStream s = new ZipInputStream(File.OpenRead(localFile)))
            {
                // The loop stops at the first .exe entry even when its name would leave the temp
                // folder. In that case exeFilename stays null and the method returns null without
                // trying later entries.
                for (ZipEntry zipEntry = s.GetNextEntry(); zipEntry != null; zipEntry = s.GetNextEntry())
                {
                    if (Path.GetExtension(zipEntry.Name).ToLower() != ".exe")
                        continue;
                    exeFilename = pathInTempFolder(zipEntry.Name);
                    if (exeFilename != null)
                    {
                        // An entry name can hold folders, such as "bin/app.exe", so the entry's
                        // folder is created before the file is written.
                        Directory.CreateDirectory(Path.GetDirectoryName(exeFilename));
                        using (FileStream streamWriter = File.Create(exeFilename))
                            copyWithProgress(s, streamWriter, zipEntry.Size);
                    }
                    break;
                }
            }
            return exeFilename != null && File.Exists(exeFilename) ? exeFilename : null;
        }

        private void copyWithProgress(Stream source, Stream target, long totalSize)
        {
            // ContentLength or an entry's Size can be -1 when unknown. The clamp then sets Maximum
            // to 1, and it also keeps sizes above int.MaxValue in range.
            pb_ProgressBar.Maximum = (int)Math.Max(1, Math.Min(int.MaxValue, totalSize));
            pb_ProgressBar.Value = 0;
            byte[] buffer = new byte[4096];
            int bytesRead;
            while ((bytesRead = source.Read(buffer, 0, buffer.Length)) > 0)
            {
                target.Write(buffer, 0, bytesRead);
                // Value is capped at Maximum because a ProgressBar rejects larger values, and the
                // sum is done in long so it cannot overflow.
                pb_ProgressBar.Value = (int)Math.Min(pb_ProgressBar.Maximum, pb_ProgressBar.Value + (long)bytesRead);
                // The copy runs on the form's own thread, so pumping messages here is what lets
                // the label and progress bar repaint.
                Application.DoEvents();
            }
        }

        /// <returns>the full path of the name inside the temp folder, null if the name would lead out of it</returns>
        private static string pathInTempFolder(string name)
        {
            string basePath = Path.GetFullPath(Path.GetTempPath());
            if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                basePath += Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(Path.Combine(basePath, name));
            // The separator added above keeps a sibling such as "C:\Temp2" from matching
            // "C:\Temp\". Names like "..\x.exe" or an absolute path resolve outside the folder and
            // give null. The length test also refuses the temp folder itself, which an empty name
            // resolves to.
            if (fullPath.Length <= basePath.Length || !fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
                return null;
            return fullPath;
        }

        #region Windows Form Designer generated code

        public Downloader()
        {
            InitializeComponent();
        }

        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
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
            this.lbl_DownloadStatus = new System.Windows.Forms.Label();
            this.pb_ProgressBar = new System.Windows.Forms.ProgressBar();
            this.SuspendLayout();
            // 
            // lbl_DownloadStatus
            // 
            this.lbl_DownloadStatus.AutoSize = true;
            this.lbl_DownloadStatus.Location = new System.Drawing.Point(10, 10);
            this.lbl_DownloadStatus.Name = "lbl_DownloadStatus";
            this.lbl_DownloadStatus.Text = "Downloading...";
            // 
            // pb_ProgressBar
            // 
            this.pb_ProgressBar.Location = new System.Drawing.Point(10, 35);
            this.pb_ProgressBar.Name = "pb_ProgressBar";
            this.pb_ProgressBar.Size = new System.Drawing.Size(364, 20);
            // 
            // Downloader
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(384, 70);
            this.ControlBox = false;
            this.Controls.Add(this.lbl_DownloadStatus);
            this.Controls.Add(this.pb_ProgressBar);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "Downloader";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Downloader";
            this.TopMost = true;
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
