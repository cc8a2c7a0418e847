/*
 * Holds busy-status state in static members behind a lazily created shared instance. That state is
 * a list of status messages, read from its most recent entry, and two progress percentages, one
 * for a top bar and one for a bottom bar. Each percentage is a plain static field, so a writer
 * such as the device manager's transfer callback and the readers of the getters share one value
 * per bar.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Threading;
using iExplorer.Tasks;

namespace iExplorer
{
    class IEBusyStatusManager
    {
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

        private static List<string> _busyStatusMessageQueue = new List<string>();

        public IEBusyStatusManager()
        {

        }

        /// <summary>
        /// Treats the list as a stack whose top is the last message added, and returns null when
        /// the list is empty. The read happens under a lock on the list itself.
        /// </summary>
        public static string MessageOnTopOfQueue
        {
            get
            {
                lock (_busyStatusMessageQueue)
                {
                    if (_busyStatusMessageQueue.Count > 0)
                    {
                        return _busyStatusMessageQueue[_busyStatusMessageQueue.Count - 1];
                    }
                }
                return null;
            }
        }

        private static IEBusyStatusManager _sharedInstance = null;

		private static double _currentProgressTopBarPercent = 0;
		private static double _currentProgressBottomBarPercent = 0;

		public static double currentProgressTopBarPercent
		{ 
			get {
				return _currentProgressTopBarPercent;
			}
		}

		public static double currentProgressBottomBarPercent
		{
			get {
				return _currentProgressBottomBarPercent;
			}
		}

		public static void UpdateTopProressBar(double currentProgress)
		{
			_currentProgressTopBarPercent = currentProgress;
		}


    }
}
