/*
 * Shows a short message in the main tab control's snackbar and can also report the message or
 * exception to the bug tracker.
 */
using iExplorer.Utilities;
using SharpRaven.Data;
using System;
using System.Runtime.CompilerServices;
using System.Windows;

namespace iExplorer
{
	public class Snack
	{
		public static void QueueMessage(string message, bool bugTrack = false)
		{
			try
			{
				// The enqueue is posted to the window's dispatcher so it runs on the UI thread;
				// without an active window nothing is shown.
				IEMainWindow.ActiveWindow?.Dispatcher.BeginInvoke((Action)(() =>
					MainTabControl.SharedInstance?.Snackbar1.MessageQueue.Enqueue(message, false)
				));
			}
			catch (Exception e)
			{
				BugTracker.CaptureException(e, ErrorLevel.Error);
			}

			if (bugTrack)
				BugTracker.CaptureMessage(message, ErrorLevel.Warning);
		}

		public static void QueueMessage(Exception ex, bool bugTrack = false)
		{
			// The default bugTrack of false stops the message being captured as well; the
			// exception itself is captured below instead.
			QueueMessage(ex?.Message);

			if (bugTrack)
				BugTracker.CaptureException(ex, ErrorLevel.Error);
		}
	}
}
