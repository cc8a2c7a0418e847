/*
 * Copies the bytes of one file system item into a caller-supplied stream as a queued action.
 * StartAction holds the instance lock while a status block runs the copy, choosing a route by item
 * type: device paths copy straight from the device, and media tracks follow their referenced item
 * to either a device copy or a local file read. After the copy returns, Pulse wakes one thread
 * waiting on the same lock. The status text properties describe the source item.
 */
using System;
using System.IO;
using Selmelin;

namespace iExplorer.Actions
{
    /// <summary>
    /// An  IEAction (delegate request to a worker thread) that
    /// allows copying of an FSI to a stream.
    /// </summary>
    internal class IEActionWriteStream :
        IEAction
    {
        public readonly IEFileSystemItem _srcFSI;
        public readonly Stream _stream;

        /// <summary>
        /// A thread that wants to wait for the copy must lock this same object and call
        /// Monitor.Wait on it, since StartAction pulses it.
        /// </summary>
        public object _locker = new object(); // ideally lock on the FSIs themselves, but since we start our own thread...

        public IEActionWriteStream(IEFileSystemItem srcFSI, ref Stream stream) :
            base(IEActionType.WriteStream, "copiedtoken.png")
        {
            _srcFSI = srcFSI;
            // Only the stream reference is kept; the action writes into it but never closes it, so
            // the caller still owns it.
            _stream = stream;
        }

        public override void StartAction()
        {
            // Monitor.Pulse is only allowed while the lock is held, so the copy and the signal
            // share this one lock block.
            lock (_locker)
            {
                MPStatusManager.SimpleStatusBlock(BusyStatusMessage,
                    () =>
                    {
                        if (_srcFSI.FSIType == FSItemType.DevicePath)
                        {
                            IEDevicePathFSI ifsi = (IEDevicePathFSI)_srcFSI;
                            ifsi.Device.CopyFromDeviceToComputer(ifsi.FullPath, _stream, ifsi.Service);
                        }
                        else if (_srcFSI.FSIType == FSItemType.MediaTrack)
                        {
                            IEFSIMediaTrack ifsi = _srcFSI as IEFSIMediaTrack;
                            // A media track holds no data itself; FSIRef names the item that does,
                            // and when it is null nothing is written.
                            IEFileSystemItem fsi = ifsi.FSIRef;

                            if (fsi != null)
                            {
                                if (fsi.FSIType == FSItemType.DevicePath)
                                {
                                    IEDevicePathFSI devPath = fsi as IEDevicePathFSI;
                                    devPath.Device.CopyFromDeviceToComputer(devPath.FullPath, _stream, devPath.Service);
                                }
                                else if (fsi.FSIType == FSItemType.LocalPath)
                                {
                                    // win path to win path - odd, but OK
                                    IELocalFSI localpath = fsi as IELocalFSI;
                                    FileStream stream = new FileStream(localpath.FullLocalPath, FileMode.Open);

                                    if (stream != null)
                                    {
                                        // Reads the freshly opened file from its start to its end
                                        // and writes it at the target stream's current position.
                                        stream.CopyTo(_stream);
                                        stream.Close();
                                    }
                                }
                            }
                        }
                    });

                // signal anyone waiting on us that we are done
                System.Threading.Monitor.Pulse(_locker);
            }
        }

        public override string BusyStatusMessage
        {
            get
            {
                return String.Format("Copying {0}...", _srcFSI.DisplayName);
            }
        }

        public override IEFileSystemItem SourceFSI
        {
            get { return _srcFSI; }
        }

        public override string DisplayPathTextBlock
        {
            get 
            {
                // The wording changes from "Copying" to "Copied" once b_isFinished is set.
                if (!b_isFinished)
                    return String.Format("Copying '{0}' to your computer", _srcFSI.DisplayName);
                else
                    return String.Format("Copied '{0}' to your computer", _srcFSI.DisplayName);
            }
        }
    }
}
