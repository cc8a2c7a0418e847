using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using iExplorer.Actions;

namespace iExplorer.Utilities
{
    /// <summary>
    /// Provides methods for drag/drop in the file treeview and listview
    /// </summary>
    class IEDragHelper
    {
        /// <summary>
        /// Caches the last resolved dragged list. The key is compared with the event's hash, but
        /// the hash of the list is what gets stored, so the cache holds only when those two happen
        /// to match.
        /// </summary>
        private static KeyValuePair<int, List<IEFileSystemItem>> currentDraggingListHashPair =
            new KeyValuePair<int, List<IEFileSystemItem>>(0, null);

        private static Point _mouseStartPoint;
        private static bool _isLeftMouseDown = false;
        private static DateTime _lastMouseDownTime = DateTime.Now;
        /// <summary>
        /// Holds the mouse-down time of the last drag that was started, so a single press starts at
        /// most one drag.
        /// </summary>
        private static DateTime _lastApprovedDrag;

        public static bool CtrlOrShiftPressed => Utilities.MPUtilities.CtrlOrShiftPressed;

        /// <summary>
        /// If the control key is currently pressed
        /// </summary>
        public static bool ForceCopyKeyPressed
        {
            get { return Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl); }
        }

        #region Utility

        /// <summary>
        /// Returns a list of IEFileSystemItems that are currently being dragged or dropped on our control (caches the response)
        /// </summary>
        /// <param name="e">The current event on the control being dragged/dropped on (e.Data must be initialized)</param>
        /// <returns>A list of the IEFileSystemItems being dragged or dropped</returns>
        private static List<IEFileSystemItem> GetDraggedFSIListWithDragEventArgs(DragEventArgs e)
        {
            // Determine if this is a drag from an external source (being dropped on the app), or from within the app
            // (dragging + dropping between two of the app's controls)
            if (currentDraggingListHashPair.Key != e.GetHashCode())
            {
                var newFSIList = new List<IEFileSystemItem>();

                // An internal drag puts item hashes in the data object, which are turned back into
                // items.
                if (e.Data.GetDataPresent("FSI HASH ARRAY"))
                {
                    // Detected a FSI HASH ARRAY - this means a drag and drop operation is being done internally
                    newFSIList.AddRange(DragManager.ConvertFSIHashArrayDataToList(e.Data.GetData("FSI HASH ARRAY") as MemoryStream));
                }

                if (e.Data.GetDataPresent(DataFormats.FileDrop))
                {
                    // Detected a FILE DROP - this means that an external source (not in the app) is
                    // being dragged and dropped into a control

                    var filesToAdd = e.Data.GetData(DataFormats.FileDrop) as string[];

                    // This replaces the list rather than appending, so when a file drop is
                    // present, any internal items found above are dropped.
                    newFSIList = new List<IEFileSystemItem>(filesToAdd.Length);

                    foreach (string file in filesToAdd)
                    {
                        // External files become local items; no parent is given.
                        var item = new IELocalFSI(null, file, true, true);
                        newFSIList.Add(item);
                    }
                }

                // With neither format present, an empty list is cached and returned, and the group
                // check then yields Nothing.
                currentDraggingListHashPair =
                    new KeyValuePair<int, List<IEFileSystemItem>>(newFSIList.GetHashCode(), newFSIList);
            }

            return currentDraggingListHashPair.Value;
        }


        /// <summary>
        /// Returns the corresponding DragDropEffect for a TransferActionType
        /// </summary>
        /// <param name="tat">IETransferActionType</param>
        /// <returns>The appropriate DragDropEffect</returns>
        public static DragDropEffects ConvertTransferActionTypeToDragDropEffects(IETransferActionType tat)
        {
            // Copy and bookmark both show the copy cursor, so the user cannot tell them apart
            // during the drag.
            DragDropEffects ddEffects = DragDropEffects.None; // default to non

            switch (tat)
            {
                case IETransferActionType.Copy:
                case IETransferActionType.CreateBookmark:
                    ddEffects = DragDropEffects.Copy;
                    break;
                case IETransferActionType.Move:
                    ddEffects = DragDropEffects.Move;
                    break;
                case IETransferActionType.MakeAlias:
                    ddEffects = DragDropEffects.Link;
                    break;
                case IETransferActionType.Nothing:
                default:
                    ddEffects = DragDropEffects.None;
                    break;
            }

            return ddEffects;
        }

        /// <summary>
        /// Helper function for determining transfer action for a group of items
        /// </summary>
        /// <param name="tat1"></param>
        /// <param name="tat2"></param>
        /// <returns></returns>
        private static IETransferActionType MergeMultipleTranasferActions(IETransferActionType tat1,
            IETransferActionType tat2)
        {
            // If they're the same, just return one
            if (tat1 == tat2)
            {
                return tat1;
            }
            // If we have one copy and one move, just return a copy
            // (Move is priority since move == copy + delete, so it's the "heavier" priority)
            if ((tat1 == IETransferActionType.Move && tat2 == IETransferActionType.Copy) ||
                (tat1 == IETransferActionType.Copy && tat2 == IETransferActionType.Move))
            {
                return IETransferActionType.Copy;
            }

            return IETransferActionType.Nothing;
        }

        /// <summary>
        /// Refuses a target that lies inside the dragged item's tree, so a folder cannot be dropped
        /// into its own descendants.
        /// </summary>
        private static bool ValidHierachyForTransfer(IEFileSystemItem target, IEFileSystemItem draggedFSI)
        {
            // We want to avoid being able to drag things onto themselves or their direct children (it should default to nothing)

            if (draggedFSI.ContainsGrandChild(target))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Reduces a list of TransferActionTypes into a single type (used for multiple dragged files)
        /// </summary>
        /// <param name="targetFSI">The FSI being dropped on</param>
        /// <param name="groupFSIs">A list of FSIs</param>
        /// <returns>A TransferActionType of the final action to perform</returns>
        private static IETransferActionType GetTransferActionTypeForGroup(IEFileSystemItem targetFSI, List<IEFileSystemItem> groupFSIs)
        {
            // A null or non-accepting target, or an empty list, means no drop.
            if (targetFSI == null || !targetFSI.AcceptsDrop || groupFSIs == null || groupFSIs.Count <= 0)
            {
                return IETransferActionType.Nothing;
            }

            IETransferActionType finalTAT = targetFSI.GetTransferActionTypeWithFSI(groupFSIs[0], ForceCopyKeyPressed);

            if (!ValidHierachyForTransfer(targetFSI, groupFSIs[0]))
            {
                finalTAT = IETransferActionType.Nothing;
            }

            // Starts at 1 because item 0 seeded the result; the loop stops early once the result
            // reaches Nothing.
            for (int i = 1; i < groupFSIs.Count; i++)
            {
                // Break if we already got to 'nothing'
                if (finalTAT == IETransferActionType.Nothing)
                {
                    break;
                }

                if (!ValidHierachyForTransfer(targetFSI, groupFSIs[i]))
                {
                    finalTAT = IETransferActionType.Nothing;
                    break;
                }

                finalTAT = MergeMultipleTranasferActions(finalTAT, targetFSI.GetTransferActionTypeWithFSI(groupFSIs[i], ForceCopyKeyPressed));
            }

            return finalTAT;
        }

        #endregion


        #region Event handlers

        /// <summary>
        /// Handles processing of an item being dragged into another control
        /// </summary>
        /// <param name="targetFSI"></param>
        /// <param name="e"></param>
        public static void Handle_DragEnter(IEFileSystemItem targetFSI, DragEventArgs e)
        {
            // Get our FSIs we're dragging
            List<IEFileSystemItem> draggedFSIs = GetDraggedFSIListWithDragEventArgs(e);

            // Do intelligent action checking
            IETransferActionType actionType = GetTransferActionTypeForGroup(targetFSI, draggedFSIs);

            // Sets the cursor effect the user sees on entry; no transfer is queued here.
            e.Effects = IEDragHelper.ConvertTransferActionTypeToDragDropEffects(actionType);

            e.Handled = true;
        }

        /// <summary>
        /// Handles processing of a drop operation
        /// </summary>
        /// <param name="targetFSI"></param>
        /// <param name="e"></param>
        public static void Handle_OnDrop(IEFileSystemItem targetFSI, DragEventArgs e)
        {
            // Get our FSIs we're dragging
            List<IEFileSystemItem> draggedFSIs = GetDraggedFSIListWithDragEventArgs(e);

            // Do intelligent action checking
            IETransferActionType actionType = GetTransferActionTypeForGroup(targetFSI, draggedFSIs);

            e.Effects = ConvertTransferActionTypeToDragDropEffects(actionType);
            e.Handled = true;

            // Do the appropriate action
            switch (actionType)
            {
                case IETransferActionType.Copy:
                    // Move and Copy both queue a copy action here, so a drop never deletes its
                    // source.
                    IEAction.AddCopyActionWithSourceArray(draggedFSIs, targetFSI);
                    break;
                case IETransferActionType.Move:
                    IEAction.AddCopyActionWithSourceArray(draggedFSIs, targetFSI);
                    break;
                case IETransferActionType.CreateBookmark:
                    // A folder dropped on Bookmarks or Computer is bookmarked there.
                    IEAction.AddTransferActionWithSourceArray(draggedFSIs, targetFSI, actionType);
                    break;
                default:
                    break;
            }


        }

        /// <summary>
        /// Handles processing of a pre mouse down event on a UI control
        /// </summary>
        /// <param name="treeOrListView">Control which we're performing the drag operation on (pass either a TreeView or ListView)</param>
        /// <param name="e">Mouse event args</param>
        public static void Handle_PreviewMouseButtomDown(IInputElement treeOrListView, MouseButtonEventArgs e)
        {
            // Records where and when the left button went down, which IsValidDrag later measures
            // against.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                // Capture where the mouse was initially pressed down
                _mouseStartPoint = e.GetPosition(treeOrListView);
                _isLeftMouseDown = true;
                _lastMouseDownTime = DateTime.Now;
            }
            else
            {
                // (-1,-1) marks that no left press was recorded; IsValidDrag treats it as no drag.
                _mouseStartPoint = new Point(-1, -1);
                _isLeftMouseDown = false;
            }
        }

        /// <summary>
        /// Checks whether or not the user's mouse has moved enough to be considered a drag
        /// </summary>
        /// <param name="treeOrList"></param>
        /// <returns></returns>
        private static bool IsValidDrag(IInputElement treeOrList)
        {
            if (Mouse.LeftButton == MouseButtonState.Pressed && _isLeftMouseDown)
            {
                if (_mouseStartPoint.X == -1 && _mouseStartPoint.Y == -1)
                {
                    return false;
                }

                // Get the current position of the mouse
                Point currentPos = Mouse.GetPosition(treeOrList);

                // Calculate the difference between where the mouse is now and where it was when pushed down
                Vector diff = _mouseStartPoint - currentPos;

                // The movement must pass the system drag threshold on either axis before timing is
                // checked.
                if (Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance ||
                    Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance)
                {
                    // Only allow for a drag/drop to happen if it it's after a 100 ms hold
                    // This solves a classical List.View issue that allows the user to perform a drag/drop
                    // when they are just trying to deselect all currently selected items in the List.View (it's a weird bug)
                    double milliseconds = DateTime.Now.Subtract(_lastMouseDownTime).TotalMilliseconds;

                    if (milliseconds > 100)
                    {
                        var now = _lastMouseDownTime;

                        // Comparing with the press time lets each press start a drag only once;
                        // further mouse moves while still held return false.
                        if (now != _lastApprovedDrag)
                        {
                            _lastApprovedDrag = now;
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Handles processing of when an item is dragged over a control
        /// </summary>
        /// <param name="treeOrListView">Control which we're performing the drag operation on (pass either a TreeView or ListView)</param>
        /// <param name="targetFSI">The FSI being dragged over</param>
        /// <param name="e">Drag event args</param>
        public static void Handle_DragOver(IInputElement treeOrListView, IEFileSystemItem targetFSI, DragEventArgs e)
        {
            // Errors while resolving the items leave the effects untouched and cancel nothing; the
            // drag just shows no new state.
            try
            {
                var draggedFSIs = GetDraggedFSIListWithDragEventArgs(e);

                IETransferActionType actionType = GetTransferActionTypeForGroup(targetFSI, draggedFSIs);

                e.Effects = ConvertTransferActionTypeToDragDropEffects(actionType);

                e.Handled = true;
            }
            catch (Exception)
            {
                // Don't throw an error if this fails - we can just return and not have a dragdrop operation occur
            }
        }

        /// <summary>
        /// Starts a drag only if every item exists and can be copied; a null item ends the check
        /// with no drag at all.
        /// </summary>
        public static void Handle_OnMouseMove(IEnumerable<IEFileSystemItem> draggedItems, Control treeOrListView, MouseEventArgs e)
        {
            var draggedFSIs = draggedItems?.ToList();
            // Only start a drag if:
            // 1) Its a valid drag 2) We have items actually dragging inside 3) They all can actually copy
            if (IsValidDrag(treeOrListView) && draggedFSIs != null && draggedFSIs.Count > 0)
            {
                bool passCheck = true;

                foreach (var draggedFSI in draggedFSIs)
                {
                    if (draggedFSI == null)
                    {
                        return;
                    }

                    if (!draggedFSI.CanCopy)
                    {
                        passCheck = false;
                        break;
                    }
                }

                if (passCheck)
                {
                    // Start a new drag/drop operation, passing the FSI in the drag data to identify ourselves
                    DragManager.BeginFSIDrag((DependencyObject)e.OriginalSource, draggedFSIs);
                }
            }
        }

        #endregion
    }
}
