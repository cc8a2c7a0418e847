/*
 * Copies one media track from a device to a folder on the computer, and can queue an iTunes import
 * afterwards. Start marks the track as copying. It then builds a destination from the saved
 * transfer directory (or from the iTunes media folder, which it saves as the setting), the track
 * type's category folder and a '|'-separated relative path. It makes the file name unique, creates
 * the folder, and copies from either a cached local file or the device. Success means the track's
 * locationOnComputer names an existing file, whether that file was just copied or was there
 * before. Only then is an IEActionImportToITunes queued.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using BriviTor_WPF;
using iExplorer.Utilities;

namespace iExplorer.Actions
{
    internal class IEActionCopyTrack : IEAction
    {
        private readonly IEFSIMediaTrack _srcTrack = null;
        private readonly bool _importToItunes = false;
        private readonly bool _isAutoRecover = false;
        private readonly bool _setMetaData = false;

        public IEActionCopyTrack(IEFSIMediaTrack trackFSI, bool importToItunes, bool isAutoRecover, bool setMetaData) :
            base(IEActionType.iTunesTrackCopy, "copiedtoken.png")
        {
            _srcTrack = trackFSI;
            _importToItunes = importToItunes;
            _isAutoRecover = isAutoRecover;
            _setMetaData = setMetaData;
        }

        /// <summary>
        /// A saved directory ending in "XML" (any case) is taken to be a file, not a folder. It is
        /// replaced by the iTunes media library directory, and that directory is written back to
        /// the settings so the value is corrected for later runs.
        /// </summary>
        private string fixSavingToITunesMusicLibraryXMLFileDirBug(string targetDir)
        {
            if (targetDir.ToUpper().EndsWith("XML"))
            {
                targetDir = MPiTunesUtilities.GetLocationOfITunesMediaLibraryDirectory();
                Properties.Settings.Default.MediaTransferDirectory = targetDir;
                Properties.Settings.Default.Save();
            }

            return targetDir;
        }
        
        /// <summary>
        /// For example, parent "C:\M", category "Music" and relative path "A||B|x.mp3" give
        /// C:\M\Music\A\B\x.mp3. The empty segment is skipped. Returns null when no parent
        /// directory is known.
        /// </summary>
        private string GetDestinationPath()
        {
            string destPath = null;
            string dirMediaParent = MPiTunesUtilities.GetLocationOfITunesMediaLibraryDirectory();

            if (!string.IsNullOrEmpty(Properties.Settings.Default.MediaTransferDirectory))
            {
                dirMediaParent = Properties.Settings.Default.MediaTransferDirectory;
                dirMediaParent = fixSavingToITunesMusicLibraryXMLFileDirBug(dirMediaParent);
            }
            else
            {
                Properties.Settings.Default.MediaTransferDirectory = dirMediaParent;
                Properties.Settings.Default.Save();
            }

            if (dirMediaParent != null)
            {
                string dirMediaDescendant = MPUtilities.GetMediaTransferCopyDestinationRelativePath(_srcTrack);
                // FIRST gets the standard folder name for the TrackType.
                string dirCategory = MPiTunesUtilities.GetCategoryFolderNameFromTrackType(_srcTrack.Track.TrackType);
                destPath = Path.Combine(dirMediaParent, dirCategory);
               
                List<string> pathComponents = new List<string>(dirMediaDescendant.Split('|'));
                foreach (string component in pathComponents)
                {
                    if (!string.IsNullOrEmpty(component))
                    {
                        destPath = Path.Combine(destPath, component);
                    }
                }
            }

            return destPath;
        }

        /// <summary>
        /// Returns true when the parent folder of targetPath exists afterwards. A null or invalid
        /// path makes the directory calls throw, and that is caught and returned as false.
        /// </summary>
        private bool CreateNeededDirectories(string targetPath)
        {
            bool success = false;

            try
            {
                // Is the target DIR existing? if not, create it                
                string targetDir = Path.GetDirectoryName(targetPath);
                if (!Directory.Exists(targetDir))
                {
                    Directory.CreateDirectory(targetDir);
                    success = Directory.Exists(targetDir);
                }
                else
                {
                    success = true;
                }
            }
            catch (Exception)
            {
                success = false;
            }

            return success;
        }

        public override void StartAction()
        {
            Start();
        }

        public bool Start()
        {
            bool success = false;
            // The status is set and pushed to the UI before any work starts, so the track shows as
            // copying for the whole operation.
            _srcTrack.Track.status = MPMediaTrackStatus.CopyingFile;
            IEMediaControl.UpdateTrackiTunesStatus(new List<IEFSIMediaTrack>() { _srcTrack });

            string destPath = GetDestinationPath();
            // Does the target path already exist? if so, increment
            destPath = MPUtilities.IncrementFilePathIfNeeded(destPath);

            // if the pref is set to not recopy, and this file is in the location, let us skip it!
            bool preventDuplicate = (_srcTrack.Track.locationOnComputer != null && File.Exists(_srcTrack.Track.locationOnComputer) && Properties.Settings.Default.DoNotRecopyDuplicates);

            // Copy File
            if (!preventDuplicate && CreateNeededDirectories(destPath))
            {
                // The copy is skipped when the duplicate setting is on and the track already has a
                // local file. In that case the success check further down still passes on the
                // existing file.
                IEFileSystemItem sourceFSI = _srcTrack.FSIRef;

                // The track cannot be read, so it is marked as a failed transfer and the method
                // returns before the success check.
                if (sourceFSI == null) {
                    MessageBox.Show("Unabled to access track: " + _srcTrack.DisplayName);
                    _srcTrack.Track.transferError = MPMediaTrackTransferErrorType.CopyFileError;
                    _srcTrack.Track.status = MPMediaTrackStatus.FailedTransfer;

                    // In auto-recover runs a static counter shared by all actions is incremented.
                    // When it reaches the total, the summary is shown. This failure path counts
                    // too, so one unreadable track does not prevent the summary from appearing.
                    if (_isAutoRecover)
                    {
                        IEAction.iTunesAutoTransferActionsCompleted++;
                        if (IEAction.iTunesAutoTransferActionsCompleted >= IEAction.totaliTunesAutoTransferActions)
                        {
                            string deviceName = _srcTrack.ParentDeviceRootFSI?.DisplayName;
                            // Falls back to "iDevice" when the track has no parent device name.
                            if (string.IsNullOrEmpty(deviceName))
                            {
                                deviceName = "iDevice";
                            }
                            IEMediaControl.ShowAutoTransferCompleteResults(deviceName, IEAction.iTunesRecoverTransferredCounts);
                        }
                    }
                    return false;
                }
                // A copy already cached on the computer is copied with File.Copy. Only
                // DirectoryNotFoundException is handled here; it is logged and returns false.
                if (sourceFSI.CachedFilePathIsLoaded)
                {
                    try
                    {
                        File.Copy(sourceFSI.CachedFilePath, destPath);
                    }
                    catch (DirectoryNotFoundException exp)
                    {
                        TorriVo.LogViewer.LogEvent("Error copying " + sourceFSI.CachedFilePath + " to " + destPath);
                        TorriVo.LogViewer.LogEvent(exp.ToString());
                        return false;
                    }
                }
                else if (sourceFSI.FSIType == FSItemType.DevicePath)
                {
                    // Device paths are copied directly by the device. When the item is neither
                    // cached nor a device path, nothing is copied, and the File.Exists check below
                    // leaves locationOnComputer unchanged.
                    IEDevicePathFSI devFsi = sourceFSI as IEDevicePathFSI;
                    devFsi.Device.CopyFromDeviceToComputer(devFsi.FullPath, destPath, devFsi.Service);
                }

                // locationOnComputer is updated only when the file actually appeared at the
                // destination.
                if (File.Exists(destPath))
                {
                    _srcTrack.Track.locationOnComputer = destPath;
                }
            }

            // This covers both a fresh copy and a duplicate that was skipped, so either case can
            // lead to an iTunes import.
            if (_srcTrack.Track.locationOnComputer != null && File.Exists(_srcTrack.Track.locationOnComputer))
            {
                success = true;

                if (_importToItunes)
                {
                    IEActionImportToITunes itunesAction = new IEActionImportToITunes(_srcTrack, _isAutoRecover, _setMetaData);
                    // The import runs as a separate queued action rather than inside this one, and
                    // it receives the same auto-recover and metadata flags.
                    QueueAction(itunesAction, true);
                }
            }

            return success;
        }

        public override string BusyStatusMessage
        {
            get { return "Copying " + _srcTrack.Title + " to Computer..."; }
        }

        public override string DisplayPathTextBlock
        {
            get
            {
                if (b_isFinished)
                {
                    return string.Format("Copied '{0}' to your computer", _srcTrack.DisplayName);
                }
                else
                {
                    return string.Format("Copying '{0}' to your computer...", _srcTrack.DisplayName);
                }
            }
        }

        public override IEFileSystemItem SourceFSI
        {
            get
            {
                return _srcTrack;
            }
        }
    }
}
