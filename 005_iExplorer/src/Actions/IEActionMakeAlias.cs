/*
 * Describes creating an alias from a target parent folder to another item and exposes them as
 * TargetParentFSI and SourceFSI for display. Starting the action always throws
 * NotSupportedException, so queuing it performs no alias creation.
 */
using System;

namespace iExplorer.Actions
{
    class IEActionMakeAlias : IEAction
    {
        public readonly IEFileSystemItem _targetParentFSI;
        public readonly IEFileSystemItem _aliasTargetFSI;


        public IEActionMakeAlias(IEFileSystemItem targetParentFSI, IEFileSystemItem aliasTarget) : base (IEAction.IEActionType.MakeAlias, null)
        {
            _targetParentFSI = targetParentFSI;
            _aliasTargetFSI = aliasTarget;
        }

        #region Display
        public override string BusyStatusMessage
        {
            get
            {
                // Uses the item being aliased, not the folder that would hold the alias.
                var msg = string.Format("Creating alias to {0}...", _aliasTargetFSI.DisplayName);
                return msg;
            }
        }
        #endregion

        #region Source and Target
        public override IEFileSystemItem TargetParentFSI
        {
            get { return _targetParentFSI; }
        }

        public override IEFileSystemItem SourceFSI
        {
            get { return _aliasTargetFSI; }
        }
        #endregion

        public override void StartAction()
        {
            throw new NotSupportedException("Creating aliases is not supported.");
        }
    }
}
