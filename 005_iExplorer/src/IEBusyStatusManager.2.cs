/*
 * Keeps a lock-guarded list of busy-status messages, where the most recently added message counts
 * as the top, and a stored top-bar progress value. Each add, remove or progress change calls
 * IEBottomBarControl.UpdateUI so that every bottom bar refreshes.
 */
using System.Collections.Generic;

namespace iExplorer
{
    /// <summary>
    /// The IEBusySTatusManager class is used to coordinate the position of a status message with 
    /// respect to the order that actions are entered in the queue.
    /// </summary>
    class IEBusyStatusManager
    {
        /// <summary>
        /// Used as a stack: the last element is the current message.
        /// </summary>
        private static List<string> _busyStatusMessageQueue = new List<string>();

        private static IEBusyStatusManager _sharedInstance = null;

        public static IEBusyStatusManager SharedInstance
        {
            get
            {
                if (_sharedInstance == null)
                {
                    _sharedInstance = new IEBusyStatusManager();
                }
                return _sharedInstance;
            }
        }

        #region constructors
        public IEBusyStatusManager()
        {        
            
        }
        #endregion
        
        public static void AddBusyStatusMessage(string msg)
        {
            lock (_busyStatusMessageQueue)
            {
              // Duplicates are allowed, so the same text added twice takes two entries.
              _busyStatusMessageQueue.Add(msg);
            }
            // Called after the lock is released, so this list's lock is not held while the bottom
            // bars are updated.
            IEBottomBarControl.UpdateUI();
        }

        public static void RemoveBusyStatusMessage(string msg)
        {
            lock (_busyStatusMessageQueue)
            {
                 // Only the first matching entry is removed. For example, with ["A","B","A"],
                 // removing "A" leaves ["B","A"], and the top is still "A".
                 _busyStatusMessageQueue.Remove(msg);
            }
            IEBottomBarControl.UpdateUI();
        }

        public static string MessageOnTopOfQueue
        {
            get
            {
                lock (_busyStatusMessageQueue)
                {
                    if (_busyStatusMessageQueue.Count > 0)
                    {
                        // The newest entry is returned; an empty list yields null below.
                        return _busyStatusMessageQueue[_busyStatusMessageQueue.Count - 1];
                    }
                }
                return null;
            }
        }

        private static double _currentProgressTopBarPercent = 0.0;
        private static double _currentProgressBottomBarPercent = 0.0;

        public static double currentProgressTopBarPercent
        {
            get
            {
                return _currentProgressTopBarPercent;
            }
        }

        public static double currentProgressBottomBarPercent
        {
            get
            {
                return _currentProgressBottomBarPercent;
            }
        }

        /// <summary>
        /// Tell IEBottomBarControl to show a progress bar for download progress.
        /// </summary>
        /// <param name="currentProgress"></param>
        public static void UpdateTopProressBar(double currentProgress)
        {
            // Stored as given with no range check, then all bars are told to refresh.
            _currentProgressTopBarPercent = currentProgress;
            IEBottomBarControl.UpdateUI();
        }
    }
}
