/*
 * Downloads an update file into the user's temp folder, takes the first .exe out of it when it is
 * a .zip, and starts that file. downloadAndInstallURL runs the steps in order: downloadURL, then
 * extractIfNeeded, then Process.Start. It closes the window on every path and shows a message when
 * a step fails. Both copy loops share totalBytesDownloaded and totalFileSize and report progress
 * to pb_ProgressBar through updateProgressBar. pathInTempFolder builds each target path and
 * rejects names that resolve outside the temp folder.
 */
using System; 
using System.Diagnostics; 
using System.Diagnostics.Eventing.Reader; 
using System.IO; 
using System.Net; 
using ICSharpCode.SharpZipLib.Zip; 

using System.Windows; 
using System.Windows.Controls; 
using System.Windows.Media.Imaging; 
using System.Windows.Interop; 
using System.Windows.Threading;

namespace BriviTor_WPF
{
    /// <summary>
    /// Interaction logic for downloader.xaml
    /// </summary>
    public partial class Downloader : Window
    {
        /// <summary>
        /// Bytes copied so far and the expected total. Each copy loop resets them, so during
        /// extraction they count the extracted entry rather than the download.
        /// </summary>
        private ulong totalBytesDownloaded;
        private ulong totalFileSize;

        public Downloader(BitmapImage icon)
        {
            InitializeComponent();
            Icon = icon;
            // The native window handle only exists after SourceInitialized, so the style change
            // waits for that event.
            this.SourceInitialized += new EventHandler(Downloader_SourceInitialized);
        }
        
        private const int GWL_STYLE = -16;
        private const int WS_SYSMENU = 0x80000; //window system menu

        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern int SetWindowLong(IntPtr hwnd, int index, int value);

        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern int GetWindowLong(IntPtr hwnd, int index);

        void Downloader_SourceInitialized(object sender, EventArgs e)
        {
            IntPtr hwnd = new WindowInteropHelper(this).Handle;
            int style = GetWindowLong(hwnd, GWL_STYLE);

            // Clearing WS_SYSMENU removes the system menu, and with it the close button, from the
            // title bar.
            SetWindowLong(hwnd, GWL_STYLE, style & ~WS_SYSMENU);
        }

        /// <summary>
        /// Gives false after a download or extraction failure, each of which has already shown its
        /// own message.
        /// </summary>
        public bool downloadAndInstallURL(String targetURL) //returns true if we should initiate a shutdown of the program to allow the update to take place
        {
            this.Title = System.Windows.Forms.Application.ProductName + " " + LocalizedResources.txtDownloader;

            String downloadedFile = downloadURL(targetURL);
            if (downloadedFile == null) 
            { 
                // error message when link to new version is incorrect
                MessageBox.Show(LocalizedResources.txtErrorDownloadingFileUpdate);
                Close();
                return false; 
            }

            String newVersionFile = extractIfNeeded(downloadedFile);
            if (newVersionFile == null) 
            {
                MessageBox.Show(LocalizedResources.txtErrorExtractingUpdate); 
                Close();
                return false; 
            }

            Close();

            // Starts the extracted .exe, or the downloaded file itself when it was not a .zip.
            System.Diagnostics.Process.Start(newVersionFile);

            return true;
        }

        private String downloadURL(String targetURL)
        {
            // The file name is the last path segment with the query dropped, e.g.
            // a/b/setup.zip?v=2 gives setup.zip.
            String[] urlComponenets = targetURL.Split('?')[0].Split('/');
            String filename = urlComponenets[urlComponenets.Length - 1];

            String targetPath = pathInTempFolder(filename);
            if (targetPath == null) { return null; }

            // An older copy is removed first because FileMode.CreateNew below throws when the file
            // already exists.
            if (File.Exists(targetPath))
            {
                try { File.Delete(targetPath); }
                catch (Exception error) 
                { 
                    // file already being used error message
                    MessageBox.Show(LocalizedResources.txtErrorSavingUpdatedVersion + "\r\n\r\nError code = " + error.ToString()); 
                    return null; 
                }
            }

            FileStream fileWriteStream = null;
            bool completed = false;
            try
            {
                WebRequest webRequest = WebRequest.Create(targetURL);
                // The 2000 ms limit covers getting the response, not the stream reads that follow.
                webRequest.Timeout = 2000;

                HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();
                // ContentLength is -1 when the server sends no length, and that case is stored as
                // 0.
                totalFileSize = webResponse.ContentLength > 0 ? (ulong)webResponse.ContentLength : 0;

                Stream responseStream = webResponse.GetResponseStream();
                Stream networkStream = webResponse.GetResponseStream();

                totalBytesDownloaded = 0;

                fileWriteStream = new FileStream(targetPath, FileMode.CreateNew);

                byte[] fileBuffer = new byte[4097];
                // Reads at most 4096 bytes at a time; a read of 0 marks the end of the response.
                int bytesRead = responseStream.Read(fileBuffer, 0, 4096);

                pb_ProgressBar.Maximum = (double)Convert.ToInt32(totalFileSize);

                while (bytesRead > 0)
                {
                    // The count and the bar are updated before each chunk is written.
                    totalBytesDownloaded += (uint)bytesRead;
                    updateProgressBar();

                    fileWriteStream.Write(fileBuffer, 0, bytesRead);
                    bytesRead = responseStream.Read(fileBuffer, 0, 4096);
                }

                fileWriteStream.Close();
                responseStream.Close();
                completed = true;
            }
            catch (Exception error) 
            { 
                MessageBox.Show(LocalizedResources.txtErrorSavingUpdatedVersion + "\r\n\r\nError code = " + error.ToString()); 
            }

            // Reached after any exception, from the request or from the file write. The partial
            // file is closed and deleted with errors ignored, and null is returned.
            if (!completed)
            {
                if (fileWriteStream != null) { try { fileWriteStream.Close(); File.Delete(targetPath); } catch { } }
                return null;
            }
            if (!File.Exists(targetPath)) { targetPath = null; }
            return targetPath;
        }

        private void updateProgressBar()
        {
            // Sets the bar's value through the window's dispatcher at Background priority and
            // waits until that has run.
            this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(delegate
                {
                    pb_ProgressBar.Value = (double)totalBytesDownloaded;
                }));
        }

        private String extractIfNeeded(String localFile)
        {
            // Files other than .zip pass through unchanged; the extension test ignores case.
            if (Path.GetExtension(localFile).ToLower() != ".zip") { return localFile; }

            lbl_DownloadStatus.Content = LocalizedResources.txtExtractingPleaseWait;

            ZipInputStream s = new ZipInputStream(File.OpenRead(localFile));
            String exeFilename = null;

            // Only the first entry ending in .exe is written out; the loop breaks after it, so
            // later entries are never read.
            ZipEntry zipEntry = s.GetNextEntry();
            while (zipEntry != null)
            {
                if (Path.GetExtension(zipEntry.Name).ToLower() == ".exe")
                {
                    // An entry name may contain folders, so the target can sit in a subfolder of
                    // temp, which is created below. A name leading outside temp gives null and
                    // ends the search.
                    exeFilename = pathInTempFolder(zipEntry.Name);
                    if (exeFilename == null)
                    {
                        s.Close();
                        break;
                    }
                    Directory.CreateDirectory(Path.GetDirectoryName(exeFilename));
                    FileStream streamWriter = File.Create(exeFilename);

                    byte[] data = new byte[2048 + 1];
                    totalBytesDownloaded = 0;

                    int bytesRead = s.Read(data, 0, 2048);

                    // Progress now tracks the entry: the count restarts at 0 and the total becomes
                    // the entry's uncompressed size.
                    totalFileSize = (ulong)zipEntry.Size;

                    while (bytesRead > 0)
                    {
                        streamWriter.Write(data, 0, bytesRead);

                        totalBytesDownloaded += (ulong)bytesRead;
                        updateProgressBar();

                        bytesRead = s.Read(data, 0, 2048);
                    }
                    streamWriter.Close();
                    s.Close();
                    break;
                }
                zipEntry = s.GetNextEntry();
            }
            // With no .exe entry, or a rejected name, exeFilename is still null; File.Exists(null)
            // is false, so null is returned.
            if (!File.Exists(exeFilename)) { exeFilename = null; }

            return exeFilename;
        }

        /// <summary>
        /// Resolves name under the temp folder. basePath gets a trailing separator so the prefix
        /// test cannot match a sibling folder such as Temp2. A name like ..\x.exe resolves outside,
        /// and an empty name resolves to the folder itself; both yield null.
        /// </summary>
        private static String pathInTempFolder(String name)
        {
            String basePath = Path.GetFullPath(Path.GetTempPath());
            if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString())) { basePath += Path.DirectorySeparatorChar; }
            String fullPath = Path.GetFullPath(Path.Combine(basePath, name));
            if (fullPath.Length <= basePath.Length || !fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)) { return null; }
            return fullPath;
        }
    }
}
