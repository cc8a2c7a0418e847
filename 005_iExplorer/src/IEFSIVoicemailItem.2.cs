/*
 * A voicemail record is shown as a read-only file item whose data comes from another item, FSIRef,
 * taken from the voicemail record. Reads, writes, length and load state are forwarded to FSIRef,
 * and they return null, -1 or false when it is missing. CachedFilePath copies FSIRef's cached file
 * once to a temp file with a .amr name built from the device ID and the record's ROWID.
 * OpenIStreamForRead is the path used for reading out data. It queues the registration dialog and
 * returns null unless the app is registered.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Web;
using System.Windows.Media;
using System.Windows.Threading;
using iExplorer.Database_Parsing.Backups.Voicemail;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Utilities;

namespace iExplorer
{
    class IEFSIVoicemailItem : IEFileSystemItem
    {
        private readonly IEVoicemailItem _voicemailItem;
        private readonly IEFSIVoicemailRoot _vmRoot;

        /// <summary>
        /// Holds the temp copy's path; it stays null until CachedFilePath is first read.
        /// </summary>
        private string _filePathWithExtension;

        //
        // Constructor
        //
        public IEFSIVoicemailItem(IEFSIVoicemailRoot vmParent, IEVoicemailItem vmi)
            : base(vmParent, FSItemType.VoicemailItem, isFolderAndIsReal: true)
        {
            _voicemailItem = vmi;
            _vmRoot = vmParent;
        }

        //
        // Override properties that affect display and editing
        //
        public override bool IsReadOnly()
        {
            return true;
        }

        public override string DisplayName
        {
            get 
            {
                // Every voicemail gets this same fixed label; the caller is shown in the Contact
                // row and in the drag file name.
                return "Voicemail from";
            }
        }

        public override ImageSource DisplayImage
        {
            get
            {
                return _voicemailItem.Image;
            }
            set
            {
                // We're not going to be able to change the source
            }
        }

        public string Contact
        {
            get
            {
                return _voicemailItem.ContactName;
            }
        }

        //
        // Preview details for IEFSIVoicemailItem
        //

        private void AddValueToPreviewDetailsList(List<IEPreviewDetailsBindingItem> l, string name, string value)
        {
            if (String.IsNullOrEmpty(value))
                return;

            // Unlike the contact item, labels are passed here with their colons already in place.
            l.Add(new IEPreviewDetailsBindingItem(name, value));
        }

        public override List<IEPreviewDetailsBindingItem> GetPreviewDetailsBindingItems()
        {
            List<IEPreviewDetailsBindingItem> l = new List<IEPreviewDetailsBindingItem>();

            AddValueToPreviewDetailsList(l, "Contact:"     , _voicemailItem.ContactName);
            // The creation time is converted to local time before formatting.
            AddValueToPreviewDetailsList(l, "Date:"        , _voicemailItem.DateCreated.ToLocalTime().ToString());
            // Duration is shown as a bare number of seconds, e.g. 42 shows as "42".
            AddValueToPreviewDetailsList(l, "Duration:"    , _voicemailItem.DurationInSeconds.ToString());
            AddValueToPreviewDetailsList(l, "Deleted On:"  , _voicemailItem.TrashedDate);

            return l;
        }

        //
        // IEFSIVoicemailItem stuff
        //
        public IEFileSystemItem FSIRef
        {
            get
            {
                return _voicemailItem.FSIRef;
            }
        }

       
        /// <summary>
        /// With no backing item there are no bytes, so null is returned rather than an empty array.
        /// </summary>
        public override byte[] ReadBytes(Int64 dataOffset, int dataLength)
        {
            if (FSIRef == null)
                return null;
            return FSIRef.ReadBytes(dataOffset, dataLength);
        }

        public override int WriteBytes(Int64 dataOffset, byte[] buffer)
        {
            if (FSIRef == null)
                return -1;
            return FSIRef.WriteBytes(dataOffset, buffer);
        }

        public override string CachedFilePath
        {
            get 
            {
                if (_filePathWithExtension == null)
                {
                    // The device ID comes from the nearest DeviceBackupRoot ancestor of the
                    // backing item, not of this item.
                    IEBackupFSI bfsi = (IEBackupFSI) FSIRef.NearestAncestorOfType(FSItemType.DeviceBackupRoot);
                    string deviceId = bfsi.UniqueDeviceID;
                    // For example, device ID "D" and ROWID 7 give "D-Voicemail-7.amr".
                    string filename = String.Format("{0}-Voicemail-{1}.amr",
                        deviceId,
                        _voicemailItem.ROWID);
                    
                    string cfpOriginal = FSIRef.CachedFilePath;
                    // The copy is made once and its path is reused. Changes to FSIRef's file after
                    // the first read are not reflected here.
                    _filePathWithExtension = MPUtilities.MakeTempCopy(FSIRef.CachedFilePath, filename);
                }
                return _filePathWithExtension;
            }
        }

        public override bool CachedFilePathIsLoaded
        {
            get 
            {
                if (FSIRef == null)
                    return false;
                return FSIRef.CachedFilePathIsLoaded; 
            }
        }

        public override Nullable<UInt64> FileLength
        {
            get {
                if (FSIRef == null)
                    return null;
                return FSIRef.FileLength;
            }
            set { /* no-op */ }
        }

        private IERegisterWindowDialog regDLG;

        public override void WriteStream(Stream stream)
        {
        }

        public override ReadableIStream OpenIStreamForRead()
        {
            // When unregistered, null is returned and the dialog is queued on the main window's
            // dispatcher, so no stream is opened.
            if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                Dispatcher MyDispatcher = IEMainWindow.ActiveWindow.Dispatcher;

                MyDispatcher.BeginInvoke(new Action(() =>
                {
                    if (regDLG == null)
                        regDLG = new IERegisterWindowDialog();

                    regDLG.ShowModal();

                }));
                return null;
            }
            else if (FSIRef != null && FSIRef.CachedFilePath != null)
            {
                // The stream reads FSIRef's cached file directly, not the renamed temp copy from
                // CachedFilePath.
                return new LocalPathIStream(FSIRef.CachedFilePath);
            }
            return null;
        }

        public override string FileNameForDragging
        {
            get {
                String s = _voicemailItem.ContactName + " " + _voicemailItem.DateCreated;
                // Colons and slashes in the date text are replaced before the general cleanup,
                // e.g. a time "10:15" becomes "10.15" and each "/" in the date becomes "-".
                s = s.Replace(":", ".");
                s = s.Replace("/", "-");
                // The ".amr" extension is added after cleaning, matching the extension of the temp
                // copy.
                return MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(s) + ".amr";
            }
        } 

    } // end IEFSIVoicemailItem
} // end namespace iExplorer
