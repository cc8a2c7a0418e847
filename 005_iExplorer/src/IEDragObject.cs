using System;
using System.Collections.Generic;
using System.Windows;
using Delay;
using TorriVo;
using System.IO;
using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// A drag and drop object that bundles a list of FSIs.
    /// </summary>
    class IEDragObject
    {
        public static readonly string FSIDragType = "selmelin.iExplorer.FSIDrag";
        public const string CFSTR_FSI_HASH_ARRAY = "FSI HASH ARRAY";

        IEFileSystemItem _fsi;

        #region Static Drag and Drop Entry Points

        /// <summary>
        /// When count is -1, fsiList is enumerated an extra time to count its items. Callers that
        /// already know the count should pass it, to avoid that extra pass.
        /// </summary>
        public static DragDropEffects BeginFSIDrag(DependencyObject dragSource, IEnumerable<IEFileSystemItem> fsiList, int count = -1)
        {
            // assumes at least one FSI in the list
            // count needs to be correct: if count > 1, create directory
            // we do this for performance reasons -- we can't use Linq because we need a count before
            // sending the array off to VirtualFileDataObject

            if (count == -1)
            {
                count = 0;
                foreach (IEFileSystemItem fsi in fsiList)
                    count++;
            }

            List<VirtualFileDataObject.FileDescriptor> fileDescriptors = new List<VirtualFileDataObject.FileDescriptor>();
            List<IEFileSystemItem> fsiListCopy = new List<IEFileSystemItem>();

            // The grandparent is the root that every dragged name is made relative to. It decides
            // whether the drop recreates a folder level or only the bare items.
            IEFileSystemItem grandparentFSI = IEFileSystemItem.CommonGrandparentOf(new List<IEFileSystemItem>(fsiList));

            // if grandparent FSI is not a directory, use the parent, as the only way that
            // could happen would be if the single FSI is not associated with a directory
            if (!grandparentFSI.IsDirectory)
                grandparentFSI = grandparentFSI.ParentNode;
            else if (count == 1) // if we're dragging from within a folder, remove top level folder, and the grandparent is the current, empty folder
                grandparentFSI = grandparentFSI.ParentNode;

            // create a fsiListCopy (list to operate on); if we're not registered, stop after the first photo
            foreach (IEFileSystemItem fsi in fsiList)
            {
                // The item is added before the check, so when unregistered the first photo is
                // still included and everything after it is dropped.
                fsiListCopy.Add(fsi);
                if (fsi.FSIType == FSItemType.Photo && IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
                    break;
            }

            // Duplicates are removed after the registration cut, so repeated items still count
            // toward the point where the loop stopped.
            MPUtilities.RemoveDuplicates<IEFileSystemItem>(fsiListCopy);

            foreach (IEFileSystemItem fsi in fsiListCopy)
            {
                string filename = grandparentFSI.WindowsStylePathToChild(fsi);
               
                if (!fsi.IsDirectory)
                {
                    VirtualFileDataObject.FileDescriptor file = new VirtualFileDataObject.FileDescriptor();
                    file.Name = filename;

                    // The stream callback is deferred. The contents are pulled from the device
                    // only when the drop target asks for them.
                    file.StreamContents = fsi.WriteStream;
                    fileDescriptors.Add(file);
                }
                else
                {
                    VirtualFileDataObject.FileDescriptor directory = new VirtualFileDataObject.FileDescriptor();
                    // Names come from WindowsStylePathToChild, so nested items keep their relative
                    // folder structure under the drop target.
                    directory.Name = filename; // keep trailing backslash
                    directory.IsDirectory = true;
                    fileDescriptors.Add(directory);

                    // we HAVE TO add at the very least once file inside the directory, because the tail FSI is
                    // actually a directory, and OLE basically ignores us creating it...
                    VirtualFileDataObject.FileDescriptor temporaryFile = new VirtualFileDataObject.FileDescriptor();
                    // OLE ignores an empty directory descriptor, so a placeholder file is written
                    // inside it to force the folder to be created.
                    temporaryFile.Name = Path.Combine(filename, "iedrag.iexplorer-temp");
                    temporaryFile.StreamContents = fsi.WriteStream;

                    fileDescriptors.Add(temporaryFile);
                }
            }

            // An empty descriptor list means there is nothing to drop. No drag is started in that
            // case.
            if (fileDescriptors.Count == 0)
            {
                LogViewer.LogEvent(LogVerbosity.STANDARD, "No copy events created for the FSI");
                return DragDropEffects.None;
            }

            VirtualFileDataObject virtualFileDataObject = new VirtualFileDataObject(null, (virtualFileDataObject1) =>
                {
                    if ((virtualFileDataObject1.PerformedDropEffect == DragDropEffects.Copy) ||
                        (virtualFileDataObject1.PerformedDropEffect == DragDropEffects.Move))
                    {
                        LogViewer.LogEvent(LogVerbosity.STANDARD, "Finished drag operation");
                    }
                });

            virtualFileDataObject.SetData(fileDescriptors);

            // client-specific code for making faster inter-iexplorer-library drag events:
            // this is not used outside of the library, passes in an FSI array hashed via the .GetHashCode() function
            // to be passed in as a special drag format type; requires on the other end that the dropping code
            // operate within the same process (memory space), and have the ability to retrieve reference-equal
            // FSIs from its model

            // usage: we create an integer array of the hashcodes of all our FSIs and pass that as a comma separated string
            // to the drop code, specified in relevant locations, then in the drop code the receiving clients
            // retrieve FSIs by comparing .GetHashCode()'s to the specified collection
            // to find the one - potentially faster than serializing or comparing via SQLite attribs

            List<string> fsiHashList = new List<string>();
            // This hash list is built from fsiList, not from fsiListCopy, so it is not shortened
            // by the registration cut or by duplicate removal.
            foreach (IEFileSystemItem fsi in fsiList)
            {
                fsiHashList.Add(fsi.GetHashCode().ToString());
            }

            string hashArray = String.Join(",", fsiHashList);

            // The registered clipboard format id is cast to short because SetData takes that type
            // for this format.
            virtualFileDataObject.SetData((short)System.Windows.DataFormats.GetDataFormat(CFSTR_FSI_HASH_ARRAY).Id, System.Text.Encoding.Default.GetBytes(hashArray));
            return VirtualFileDataObject.DoDragDrop(dragSource, virtualFileDataObject, System.Windows.DragDropEffects.All);
        }

        #endregion Static Entry Points

        public IEDragObject()
        {
        }

        public IEDragObject (IEFileSystemItem fsi)
        {
            _fsi = fsi;
        }

        /// <summary>
        /// Hash codes are only meaningful within this process. Items are resolved by matching
        /// GetHashCode against the live model, and hashes with no match produce no entry.
        /// </summary>
        public static List<IEFileSystemItem> ConvertFSIHashArrayDataToList(MemoryStream hashedFSIMemStream)
        {
            // take the memstream and convert it to an FSI list
            // note that ourselves must have access to the FSIs passed in to be successful
            // for our purposes intra-client, should be OK. For external purposes, a bit more work would have to go on here

            string[] hashStrings = System.Text.Encoding.UTF8.GetString(hashedFSIMemStream.ToArray()).Split(new char[] { ',' });
            List<IEFileSystemItem> eligibleFSIs = IEFileSystemItem.GetFSIWithHashStrings(hashStrings);

            return eligibleFSIs;
        }
    }
}
