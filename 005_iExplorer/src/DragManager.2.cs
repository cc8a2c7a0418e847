/*
 * Starts a shell drag of file-system items by packaging them as virtual files, and tracks the copy
 * with one progress item. BeginFSIDrag picks a common parent folder and builds a FileDescriptor
 * for each item. Where an item can open a ReadableIStream, that stream is registered with a new
 * DragManager so its DataRead events drive a shared progress bar and cancel button; otherwise the
 * item's WriteStream callback supplies the contents. Item hash codes are also stored under a
 * custom format, which ConvertFSIHashArrayDataToList maps back to items. Cleanup closes the
 * streams and removes the progress UI when the data object is released or the drag ends with no
 * effect.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows;
using Selmelin.MPStatusManager;
using TorriVo;
using Delay;
using iExplorer.File_System_Item.DragAndDrop;

namespace iExplorer
{
    class DragManager
    {
        //Names of the data formats we use to store full objects
        //inside the DataObect that is sent around for the drag and drop
        //events
        public const string CFSTR_FSI_HASH_ARRAY = "FSI HASH ARRAY";

        //Base class of a manager of the drags:
        protected DragManager()
        {
        }

        //The item that is tracked with copy-progress
        private MPStatusItem _statusItem;

        /// <summary>
        /// Every stream registered for this drag; the cancel handler and Cleanup both iterate it.
        /// </summary>
        private List<ReadableIStream> _streams =
            new List<ReadableIStream>();

        /// <summary>
        /// Subscribes to the stream's DataRead so each read updates progress; Cleanup later
        /// unsubscribes and closes it.
        /// </summary>
        protected void AddStream(ReadableIStream stream)
        {
            _streams.Add(stream);
            stream.DataRead += HandleDataRead;
        }

        protected void HandleDataRead(object sender, DataReadEventArgs e)
        {
            ReadableIStream stream = sender as ReadableIStream;
            if (stream == null)
            {
                return;
            }

            // The first read of any stream creates the progress item, shows the cancel button and
            // hooks the cancel handler; later reads only update the item.
            if (_statusItem == null)
            {
                _statusItem = MPStatusManager.CreateProgressItem("");
                IEBottomBarControl.SetCancelButtonIsVisible(true);
                IEBottomBarControl.AddClickedCancelHandler(ClickedCancelHandler);
            }

            // Text and progress reflect whichever stream reported last. For example, a position of
            // 512 in a 2048-byte file gives 0.25.
            _statusItem.Text = "Copying " + stream.ItemName;
            _statusItem.Progress =
                ((double)e.CurrentPosition) / ((double)stream.FileLength);
        }

        protected void ClickedCancelHandler(object sender, EventArgs e)
        {
            // Cancel flags every stream; their Read methods then report zero bytes, which ends the
            // transfer for the reader.
            foreach (ReadableIStream stream in _streams)
            {
                stream.Cancel();
            }
        }

        protected void Cleanup()
        {
            // Unsubscribes before closing each stream, then hides the cancel button and removes
            // its handler so no state carries over to the next drag.
            foreach (ReadableIStream stream in _streams)
            {
                stream.DataRead -= HandleDataRead;
                stream.Close();
            }

            MPStatusManager.RemoveItem(_statusItem);

            IEBottomBarControl.SetCancelButtonIsVisible(false);
            IEBottomBarControl.RemoveClickedCancelHandler(
                ClickedCancelHandler);
        }

        public static DragDropEffects BeginFSIDrag(DependencyObject dragSource,
                IEnumerable<IEFileSystemItem> fsiList, int count = -1)
        {
            // A count of -1 means the caller supplied none, so the items are enumerated to count
            // them; the count matters only for the single-folder case below.
            if (count == -1)
            {
                count = 0;
                foreach (IEFileSystemItem item in fsiList)
                {
                    ++count;
                }
            }

            List<Delay.VirtualFileDataObject.FileDescriptor> fileDescriptors
                = new List<Delay.VirtualFileDataObject.FileDescriptor>();
            List<IEFileSystemItem> fsiList2 = new List<IEFileSystemItem>();

            // Relative names are built from this item. A file is replaced by its parent folder,
            // and a single dragged folder is also replaced by its parent, so paths are relative to
            // that parent rather than to the folder itself.
            IEFileSystemItem commonGrandparent =
                IEFileSystemItem.CommonGrandparentOf(
                new List<IEFileSystemItem>(fsiList));
            if (!commonGrandparent.IsDirectory)
            {
                commonGrandparent = commonGrandparent.ParentNode;
            }
            else if (count == 1)
            {
                //If the common grandparent is a single element
                //pick the parent of the single element as the top:
                commonGrandparent = commonGrandparent.ParentNode;
            }

            // Copies the items, stopping right after the first photo when registration status is
            // not IsRegistered; that photo is still included and later items are dropped.
            foreach (IEFileSystemItem item in fsiList)
            {
                fsiList2.Add(item);
                if (item.FSIType == FSItemType.Photo
                    && IERegistrationManager.RegistrationStatus
                        != IERegistrationManager.IERegistrationStatus.IsRegistered)
                {
                    break;
                }
            }
            // Duplicates are removed here so each item produces a single set of descriptors.
            Utilities.MPUtilities.RemoveDuplicates(fsiList2);

            DragManager manager = new DragManager();

            foreach (IEFileSystemItem item in fsiList2)
            {
                string windowsStylePath =
                    commonGrandparent.WindowsStylePathToChild(item);

                // A file with an openable stream is served through that stream and tracked for
                // progress; otherwise its bytes come from the item's WriteStream callback and are
                // not tracked.
                if (!item.IsDirectory)
                {
                    ReadableIStream byteStream = item.OpenIStreamForRead();
                    if (byteStream != null)
                    {
                        Delay.VirtualFileDataObject.FileDescriptor fd =
                            new Delay.VirtualFileDataObject.FileDescriptor()
                        {
                            Name = windowsStylePath,
                            StreamInterface = byteStream
                        };
                        fileDescriptors.Add(fd);
                        manager.AddStream(byteStream);
                    }
                    else
                    {
                        Delay.VirtualFileDataObject.FileDescriptor fd =
                            new Delay.VirtualFileDataObject.FileDescriptor()
                        {
                            Name = windowsStylePath,
                            StreamContents = item.WriteStream
                        };
                        fileDescriptors.Add(fd);
                    }
                }
                else
                {
                    // A folder yields a directory entry plus a placeholder file named
                    // iedrag.iexplorer-temp inside it, whose contents come from the item's
                    // WriteStream.
                    Delay.VirtualFileDataObject.FileDescriptor folderFD =
                        new Delay.VirtualFileDataObject.FileDescriptor()
                        {
                            Name = windowsStylePath,
                            IsDirectory = true
                        };
                    fileDescriptors.Add(folderFD);
                    Delay.VirtualFileDataObject.FileDescriptor fd =
                        new Delay.VirtualFileDataObject.FileDescriptor()
                        {
                            Name = Path.Combine(windowsStylePath, "iedrag.iexplorer-temp"),
                            StreamContents = item.WriteStream
                        };
                    fileDescriptors.Add(fd);
                }
            }

            // With nothing to offer, the drag is not started, and the manager holds no streams
            // that need releasing.
            if (fileDescriptors.Count == 0)
            {
                LogViewer.LogEvent(LogViewer.LogEventType.DragDrop,
                    "No copy events created for the FSI");
                return DragDropEffects.None;
            }

            //This is the file data object, and it won't be completed-destroyed until
            //the DoneWithDataObject is called (which is how the cleanup can be done).
            //This means that the copy occurs while the catching control holds
            //the IDataObject - so they essentially all copy to the dwell control
            //if that is the place where you drop the data.
            VirtualFileDataObject virtualFileDO =
                new VirtualFileDataObject(null, (vfdo) =>
                {
                    // Cleanup runs for every outcome; only a Copy or Move effect is logged as
                    // finished.
                    manager.Cleanup();

                    if (vfdo.PerformedDropEffect == DragDropEffects.Copy ||
                        vfdo.PerformedDropEffect == DragDropEffects.Move)
                    {
                        LogViewer.LogEvent(LogViewer.LogEventType.DragDrop,
                            "Finished drag operation");
                    }
                });

            //Set the data given the list of FileDescriptors:
            virtualFileDO.SetData(fileDescriptors);

            // Hashes come from the original fsiList, not the filtered fsiList2, so items cut off
            // by the registration check are still listed.
            List<string> fsiHashedStrings = new List<string>();
            foreach (IEFileSystemItem fsi in fsiList)
            {
                fsiHashedStrings.Add(fsi.GetHashCode().ToString());
            }
            string hashCommaList = string.Join(",", fsiHashedStrings);

            // The format id is narrowed to Int16 for this SetData overload.
            virtualFileDO.SetData(
                (Int16)DataFormats.GetDataFormat(
                    DragManager.CFSTR_FSI_HASH_ARRAY).Id,
                Encoding.Default.GetBytes(hashCommaList));

            //Begin the operation.
            DragDropEffects returnBehavior = VirtualFileDataObject.DoDragDrop(
                dragSource, virtualFileDO, DragDropEffects.All);
            // A None result means no target took the data, so the streams and progress UI are
            // released here.
            if (returnBehavior == DragDropEffects.None)
            {
                manager.Cleanup();
            }
            return returnBehavior;
        }

        public static List<IEFileSystemItem> ConvertFSIHashArrayDataToList(MemoryStream hashedFSIMemStream)
        {
            // Decodes as UTF-8 and splits on commas, reversing the list written in BeginFSIDrag.
            // For example, "123,456" yields two hash strings for GetFSIWithHashStrings to resolve.
            string commaDelimitedList = Encoding.UTF8.GetString(hashedFSIMemStream.ToArray());
            string[] individualHashes = commaDelimitedList.Split(',');
            List<IEFileSystemItem> fsiList = IEFileSystemItem.GetFSIWithHashStrings(individualHashes);
            return fsiList;
        }
    }
}
