using System;
using System.Collections.Generic;
using System.Linq;

namespace Selmelin
{
    //=============================================================================================
    // MPStatusManager
    internal class MPStatusManager
    {
        // There is one delegate that allows for callbacks by the status item that was canceled
        // from the UI:
        public delegate void CancelFromUICallback(MPStatusItem canceledItem);

        //----------------------------------------
        // The status text stack.  It is in the format:
        // [ <item 1> <item 2> ... ] with <item N>s
        // being MPStatusItem classes
        private static List<MPStatusItem> g_statusItems = new List<MPStatusItem>();

        // The item class held in the stack above.  An item *may* contain a progress meter
        public class MPStatusItem
        {
            // Do we have any progress information?
            private double? _progress;

            // Our display text
            private string _text;

            // Other information about the specific status item
            private object _contextObject = null;

            public MPStatusItem(string text, bool doProgress)
            {
                _text = text;
                if (doProgress)
                    _progress = 0.0;
                else _progress = null;
            }

            // Our display text
            public string Text
            {
                get { return _text; }
                // Routed through the manager so every text change also raises StatusUpdated.
                set { MPStatusManager.UpdateItemText(this, value); }
            }

            // 0.0 - 1.0, use at your discretion
            public double Progress
            {
                // An item created without progress reads as 0.0 here; check HasProgress to tell
                // that apart from real zero progress.
                get { return (_progress != null) ? (double)_progress : 0.0; }
                set { MPStatusManager.UpdateItemProgress(this, value); }
            }

            // Do we have progress to show?
            public bool HasProgress
            {
                get { return (_progress != null); }
            }

            // Only sets the value, does NOT trigger a UI update!
            // Shouldn't be used externally - only by the internal call that the manager
            // is using to update all of the values (see inner static calls below)
            public void SetTextValue(string text)
            {
                _text = text;
            }
            public void SetProgressValue(double progress)
            {
                // Progress cannot be added later: an item created without progress stays without
                // it and ignores this value.
                if (_progress != null)
                    _progress = progress;
            }

            // Cancelation event/callback target
            event CancelFromUICallback _uiDidCancel;
            public event CancelFromUICallback UIDidCancel
            {
                add { _uiDidCancel += value; }
                remove { _uiDidCancel -= value; }
            }

            // Meant to be called by the UI, to request canceling of a particular item
            // via the callback that was established with the item creator
            public void AlertCancelFromUI()
            {
                // Runs each subscriber on the calling thread; with no subscriber the request is
                // silently dropped.
                if (_uiDidCancel != null)
                    _uiDidCancel(this);
            }

            // Can the UI pass this item to be canceled?
            public bool HasCancelTarget()
            {
                return (_uiDidCancel != null);
            }

            // Our context object (can be anything). Useful for identifying the item
            // by the context that it is being used within...
            public object ContextObject
            {
                get { return this._contextObject; }
                set { this._contextObject = value; }
            }
        }

        //=========================================================================================
        // Status item creation - these methods represent how to receive an item from the manager.
        //
        // Create an indefinite item - this has no progress indicator, it's just a thinker
        public static MPStatusItem CreateIndefiniteItem(string text)
        {
            MPStatusItem newItem = new MPStatusItem(text, false);

            // The stack is shared with the UI thread that draws the status bar,
            // so access to it is locked
            lock(g_statusItems)
            {
                // Newer items go at the end, which the lookup methods treat as the top of the
                // stack.
                g_statusItems.Add(newItem);
            }

            // Tell any listener that the status changed
            Action handler = StatusUpdated;
            // The event is copied first so a listener removed on another thread between the check
            // and the call does not cause a null call.
            if (handler != null)
                handler();

            return newItem;
        }

        // Create a progress item - this has a progress bar that can be updated with the
        // 0.0-1.0 value
        public static MPStatusItem CreateProgressItem(string text)
        {
            MPStatusItem newItem = new MPStatusItem(text, true);

            // The stack is shared with the UI thread that draws the status bar,
            // so access to it is locked
            lock (g_statusItems)
            {
                g_statusItems.Add(newItem);
            }

            // Tell any listener that the status changed
            Action handler = StatusUpdated;
            if (handler != null)
                handler();

            return newItem;
        }

        // Remove a status item - must be done when you are completed, or by cancel
        public static void RemoveItem(MPStatusItem item)
        {
            // PN: 3005
            if (item == null)
                return;

            lock (g_statusItems)
            {
                // Removing an item twice, or one already dropped by CancelAllItems, is harmless.
                if (g_statusItems.Contains(item))
                    g_statusItems.Remove(item);
            }

            // Listeners are notified even when nothing was removed.
            Action handler = StatusUpdated;
            if (handler != null)
                handler();
        }


        //==========================================================================================
        // More general-purpose public methods
        //
        // Get the text in the top item of the status stack
        public static string GetTopItemText()
        {
            string returnString = null;

            // Drill from the top down until a status item contains a non-null text value
            lock(g_statusItems)
            {
                if (g_statusItems.Count > 0)
                {
                    for (int i = g_statusItems.Count - 1; i >= 0; i--)
                    {
                        // Items whose text is null are skipped, so a lower item's text shows
                        // through; null comes back when every item has null text or the stack is
                        // empty.
                        returnString = g_statusItems[i].Text;
                        if (returnString != null)
                            break;
                    }
                }
            }

            return returnString;
        }

        // Get the text in the top item of the status stack that has a progress bar
        public static string GetTopProgressItemText()
        {
            string returnString = null;

            // Drill from the top down until a status item has a progress bar
            lock (g_statusItems)
            {
                for (int i = g_statusItems.Count - 1; i >= 0; i--)
                {
                    MPStatusItem item = g_statusItems[i];
                    if (item.HasProgress)
                    {
                        returnString = item.Text;
                        break;
                    }
                }
            }

            return returnString;
        }

        // Get the progress of the top item of the status stack that has a progress bar
        // note the nullable double return value
        public static double? GetTopItemProgress()
        {
            double? returnProgress = null;

            // Drill from the top down until a status item has a progress bar
            lock (g_statusItems)
            {
                for (int i = g_statusItems.Count - 1; i >= 0; i--)
                {
                    MPStatusItem item = g_statusItems[i];
                    if (item.HasProgress)
                    {
                        // Only items created with progress are considered, so indefinite items
                        // never hide a progress bar beneath them.
                        returnProgress = item.Progress;
                        break;
                    }
                }
            }

            return returnProgress;
        }

        // Retrieves the combined progress of any items which have progress bars,
        // including the top item as well (useful for percent complete shows)
        public static double? GetTotalItemsProgress()
        {
            // Running total and progress-items count
            double total = 0.0;
            int progressItems = 0;

            // Add up the progress indicators of all item that present them
            lock (g_statusItems)
            {
                foreach (MPStatusItem item in g_statusItems)
                {
                    if (item.HasProgress)
                    {
                        total += item.Progress;
                        progressItems++;
                    }
                }
            }

            // Find the average if there was at least one item with a progress bar...
            return (progressItems == 0) ? null : (double?)(total / progressItems);
        }

        // Wether we have a status item in the stack or not...
        public static bool HasStatusItems()
        {
            bool hasItems = false;

            lock (g_statusItems)
            {
                hasItems = (g_statusItems.Count > 0);
            }

            return hasItems;
        }

        // Is there one (or more!) of the stack items, regardless where it is,
        // actually cancelable by the UI? (see AlertCancelFromUI())
        public static bool HasAnyCancelableItems()
        {
            bool returnBool = false;

            lock (g_statusItems)
            {
                foreach (MPStatusItem item in g_statusItems)
                {
                    if (item.HasCancelTarget())
                    {
                        returnBool = true;
                        break;
                    }
                }
            }

            return returnBool;
        }


        //========================================================================================
        // Simple status block (implement try-finally structure for you),
        // indefinite with passed text and action.
        // An item is only shown if someone listens for status updates.
        public static void SimpleStatusBlock(string text, Action block)
        {
            MPStatusItem newItem = null;
            try
            {
                // With no listener no item is created, so the block runs without a status entry.
                if (StatusUpdated != null)
                    newItem = CreateIndefiniteItem(text);
                block();
            }
            catch (Exception e) { TorriVo.LogViewer.LogEvent(1, String.Format("MPStatusManager.SimpleStatusBlock() caught an exception: {0}", e)); }
            finally
            {
                // Ensure removal
                if (newItem != null) RemoveItem(newItem);
            }
        }


        //==========================================================================================
        // CancelAll - call to cancel all status items in the stack...
        //
        // PN: 2999
        // This will iterate and send the cancel event (AlertCancelFromUI) to
        // whatever items are waiting for it, if alertFromUI is set.  The list
        // is cleared either way.
        public static void CancelAllItems(bool alertFromUI)
        {
            // Collect the items first, so the cancel callbacks are not
            // called while the stack is locked.
            List<MPStatusItem> items = new List<MPStatusItem>();
            lock (g_statusItems)
            {
                // With alertFromUI false the items are dropped without any cancel callback, and
                // StatusUpdated is raised in either case.
                if (alertFromUI)
                {
                    foreach (MPStatusItem item in g_statusItems)
                        items.Add(item);
                }

                // Remove them all
                g_statusItems.Clear();
            }

            // Call each cancel (if there was a method passed to it in the .UIDidCancel event)
            foreach (MPStatusItem item in items)
                item.AlertCancelFromUI();

            // Tell any listener that the status changed
            Action handler = StatusUpdated;
            if (handler != null)
                handler();
        }


        //=======================================================================================
        // When a status item is added, removed, or its text or progress changes,
        // this event will be triggered so that any interested object may act accordingly.
        //
        // It is raised on the thread that made the change.
        public static event Action StatusUpdated;



        //=======================================================================================
        // Item updates
        //

        public static void UpdateItemText(MPStatusItem item, string text)
        {
            // No locking here: the item field changes without taking the stack lock, and the event
            // fires on the calling thread.
            item.SetTextValue(text);

            Action handler = StatusUpdated;
            if (handler != null)
                handler();
        }

        public static void UpdateItemProgress(MPStatusItem item, double progress)
        {
            item.SetProgressValue(progress);

            Action handler = StatusUpdated;
            if (handler != null)
                handler();
        }
    }
}
