/*
 * Wraps one or more items as a ThumbnailRequest action with a fixed busy message. The single-item
 * constructor builds a new list, while the list constructor keeps the caller's list itself.
 * StartAction runs no code of its own.
 */
using System.Collections.Generic;

namespace iExplorer.Actions
{
    class IEActionThumbnailRequest : IEAction
    {
        public readonly List<IEFileSystemItem> _sourceList;


        public IEActionThumbnailRequest(IEFileSystemItem fsiSource) : base(IEActionType.ThumbnailRequest, null)
        {
            _sourceList = new List<IEFileSystemItem>();
            _sourceList.Add(fsiSource);
        }

        public IEActionThumbnailRequest(List<IEFileSystemItem> fsis) : base(IEActionType.ThumbnailRequest, null)
        {
            _sourceList = fsis;
        }

        #region Display
        public override string BusyStatusMessage
        {
            get
            {
                var msg = string.Format("Loading thumbnail(s)...");
                return msg;
            }
        }
        #endregion

        public override void StartAction()
        {

        }
    }
}
