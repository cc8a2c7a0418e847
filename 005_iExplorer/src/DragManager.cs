/*
 * Starts a shell drag of device file system items by offering them as virtual files. BeginFSIDrag
 * picks a common ancestor for relative names, filters the list when the app is unregistered,
 * builds one file descriptor per item and hands them to VirtualFileDataObject.DoDragDrop. Each
 * file stream is registered with a private DragManager instance. Its DataRead handler drives the
 * shared DragDropStatus progress, and its Cleanup closes the streams. Cleanup runs from the
 * drop-completion callback, or directly when the drag returns None. A list of item hash codes
 * travels alongside under a custom clipboard format so the items can be looked up again from the
 * drop data.
 */
using Delay;
using Humanizer;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Utilities;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;

namespace iExplorer
{
    public class DragManager
    {
        /// <summary>
        /// Name of the registered clipboard format that carries the comma-separated hash codes;
        /// BeginFSIDrag writes it and ConvertFSIHashArrayDataToList reads it back.
        /// </summary>
        public const string CFSTR_FSI_HASH_ARRAY = "FSI HASH ARRAY";

        /// <summary>
        /// Streams opened for the current drag; the same list is canceled on a cancel event and
        /// closed by Cleanup.
        /// </summary>
        List<ReadableIStream> _streams = new List<ReadableIStream>();

        protected DragManager()
        {
            // The handler is attached to a static event, so this instance reacts whenever the
            // shared status reports a cancel.
            DragDropStatus.CanceledEventHandler += DragDropStatus_CanceledEventHandler;
        }

        private void DragDropStatus_CanceledEventHandler(object sender, EventArgs e)
        {
            _streams.ForEach(x => x.Cancel());
        }

        protected void AddStream(ReadableIStream stream)
        {
            _streams.Add(stream);
            stream.DataRead += HandleDataRead;
        }

        /// <summary>
        /// Progress is a percentage of the stream's FileLength: reading position 512 of a 2048-byte
        /// file gives 25. Senders that are not ReadableIStream are ignored.
        /// </summary>
        protected void HandleDataRead(object sender, DataReadEventArgs e)
        {
            ReadableIStream stream = sender as ReadableIStream;
            if (stream == null) return;

            DragDropStatus.SharedInstance.CurrentItemProgressIsVisible = true;
            DragDropStatus.SharedInstance.Message = "Copying " + stream.ItemName;
            DragDropStatus.SharedInstance.HasFiniteProgress = true;
            DragDropStatus.SharedInstance.CurrentItemProgress = (e.CurrentPosition * 100) / (double)stream.FileLength;
            DragDropStatus.SharedInstance.MaxTotalProgress = 100;
        }

        /// <summary>
        /// Unhooks progress before closing each stream so no later read updates the status, then
        /// marks the shared status inactive.
        /// </summary>
        protected void Cleanup()
        {
            _streams.ForEach(x => {
                x.DataRead -= HandleDataRead;
                x.Close();
            });

            DragDropStatus.SharedInstance.CurrentItemProgressIsVisible = false;
            DragDropStatus.SharedInstance.Message = "Transfer complete!";
            DragDropStatus.SharedInstance.IsActive = false;
        }

        public static DragDropEffects BeginFSIDrag(DependencyObject dragSource, List<FileSystemItem> fsiList)
        {
            DragDropStatus.SharedInstance.IsActive = true;
            DragDropStatus.SharedInstance.Message = "Dragging " + "item".ToQuantity(fsiList.Count);
            DragDropStatus.SharedInstance.CurrentItemProgressIsVisible = false;

            int originalCount = fsiList.Count;

            FileSystemItem commonAncestor = FileSystemItem.CommonGrandparentOf(fsiList);
            // A file as common ancestor is replaced by its folder. A lone dragged directory is
            // also replaced by its parent, so relative paths are measured from one level above it
            // rather than from the directory itself.
            if (commonAncestor.IsDirectory == false)
            {
                commonAncestor = commonAncestor.ParentNode;
            }
            else if (originalCount == 1)
            {
                commonAncestor = commonAncestor.ParentNode;
            }

            List<FileSystemItem> fsiListToTransfer = fsiList;

            bool showRegitrationModalUponCompletion = false;
            bool showRegitrationModalCountdown = false;

            if (!RegistrationManager.AppIsRegistered)
            {
                fsiList.Where(x => x.FSIType != FSItemType.Photo).Uniq();
            }
            else
            {
                fsiList.Uniq();
            }

            if (RegistrationManager.AppIsNotRegistered)
            {
                // Any photo, album, photos root or media track in the dragged list turns on the
                // registration prompt after the drop.
                showRegitrationModalUponCompletion = fsiList.Any(x => new[] { FSItemType.Photo, FSItemType.PhotoAlbum, FSItemType.PhotosRoot, FSItemType.MediaTrack }.Contains(x.FSIType));
                fsiListToTransfer = fsiList.Where(x => x.FSIType != FSItemType.Photo).Uniq().ToList();

                int count = 0;
                // Keeps only the first 10 media tracks, but count still rises for every media
                // track because ToList runs the filter fully before the next line. With 15 tracks,
                // 10 are kept and count ends at 15, so any media track turns on the countdown.
                fsiListToTransfer = fsiListToTransfer.Where(x => x.FSIType == FSItemType.MediaTrack ? count++ < 10 : true).ToList();

                showRegitrationModalCountdown = count > 0;
            }

            List<VirtualFileDataObject.FileDescriptor> fileDescriptorList = new List<VirtualFileDataObject.FileDescriptor>();

            DragManager manager = new DragManager();

            foreach (FileSystemItem fsi in fsiListToTransfer)
            {
                // Each descriptor name is the item's path relative to the common ancestor.
                var relativePath = commonAncestor.WindowsStylePathToChild(fsi);

                if (fsi.IsDirectory == false)
                {
                    ReadableIStream stream = fsi.OpenIStreamForRead();
                    // Files whose stream cannot be opened are skipped rather than stopping the
                    // drag.
                    if (stream == null) continue;

                    fileDescriptorList.Add(new VirtualFileDataObject.FileDescriptor
                    {
                        Name = relativePath,
                        Length = (long?)fsi.FileLength,
                        ChangeTimeUtc = fsi.DateModified?.ToUniversalTime(),
                        IsDirectory = false,
                        StreamInterface = stream
                    });
                    manager.AddStream(stream);
                }
                else
                {
                    // A directory becomes a folder entry plus a placeholder file named
                    // iedrag.iexplorer-temp inside it, whose contents come from the item's
                    // WriteStream.
                    fileDescriptorList.Add(new VirtualFileDataObject.FileDescriptor { Name = relativePath, IsDirectory = true });
                    fileDescriptorList.Add(new VirtualFileDataObject.FileDescriptor { Name = relativePath.PathCombine("iedrag.iexplorer-temp"), StreamContents = fsi.WriteStream });
                }

            }

            if (fileDescriptorList.Count == 0)
            {
                // No descriptor means no stream was registered either, so returning here needs no
                // cleanup.
                return DragDropEffects.None;
            }

            // Runs when the drop completes: closes streams, then shows the registration prompt if
            // the filtering above asked for it.
            VirtualFileDataObject virtualFileDataObject = new VirtualFileDataObject(null, vfdo =>
            {
                manager.Cleanup();

                if (showRegitrationModalUponCompletion == true)
                {
                    RegistrationManager.AssertRegistrationRequired(showRegitrationModalCountdown, "Drag Drop");
                }

                vfdo.PerformedDropEffect.In(new DragDropEffects?[] { DragDropEffects.Copy, DragDropEffects.Move });
            });

            virtualFileDataObject.SetData(fileDescriptorList);

            // Hashes come from the full dragged list, not from the filtered transfer list.
            string fsiHashArray = fsiList.Select(x => x.GetHashCode().ToString()).Join(",");
            virtualFileDataObject.SetData((short)DataFormats.GetDataFormat(CFSTR_FSI_HASH_ARRAY).Id, Encoding.Default.GetBytes(fsiHashArray));

            DragDropEffects performedDropEffects = VirtualFileDataObject.DoDragDrop(dragSource, virtualFileDataObject, DragDropEffects.All);

            // When nothing was dropped, the streams are closed here instead.
            if (performedDropEffects == DragDropEffects.None)
            {
                manager.Cleanup();
            }

            return performedDropEffects;
        }

        /// <summary>
        /// Splits the comma-joined hash codes and resolves each through
        /// FileSystemItem.FSIWithHashCode, keeping their order.
        /// </summary>
        public static List<FileSystemItem> ConvertFSIHashArrayDataToList(MemoryStream hashedFSIMemStream)
        {
            return Encoding.UTF8.GetString(hashedFSIMemStream.ToArray()).Split(',').Select(x => FileSystemItem.FSIWithHashCode(x)).ToList();
        }
    }
}
