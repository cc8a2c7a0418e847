/*
 * Shows the folder tree bound to the shared root's NavbarChildren, so devices added or removed
 * later appear without rebuilding the tree. Every instance registers in a static list so refreshes
 * and expands can be sent to all of them. Selecting a node sets the window's selected directory
 * and stops media preview playback. Drags start from the node under the initial press. Drops go to
 * the node under the pointer, with no folder fallback. Right-clicks attach the hit node's context
 * menu.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Input;
using System.Collections.Generic;
using System.Windows.Threading;



using iExplorer.Utilities;

namespace iExplorer.Controls
{
    /// <summary>
    /// Interaction logic for IENavbar.xaml
    /// </summary>
    public partial class Navbar : UserControl
    {

        #region Properties
        public IETabItemControl ParentTabItemControl { get; set; }
        #endregion             //Properties

        #region Static Data
        /// <summary>
        /// Each constructed navbar is appended here and never removed, so the static broadcast
        /// methods reach every instance created so far.
        /// </summary>
        public static List<IENavbar> allInstnaces = new List<IENavbar>();
        /// <summary>
        /// Always returns the first navbar constructed, whichever instance this property is read
        /// on.
        /// </summary>
        public IENavbar ActiveNavbar { get { return IENavbar.allInstnaces[0]; } }
        public static bool _foceCopy = false;
        #endregion              //Static Data

        private delegate void ExpandDel(IEFileSystemItem fsi);
        private delegate void RefreshDel();

        #region Constructor
        public Navbar()
        {
            this.InitializeComponent();
            allInstnaces.Add(this);

            // Any exception during binding or menu setup is swallowed, so construction still
            // completes, possibly without the bound tree or shared menu.
            try
            {
                // The root replaces its Children with each device added or removed: the tree follows
                // its NavbarChildren (a device connected after start was never listed).
                treeViewNavbar.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding(nameof(IERootFSI.NavbarChildren)) { Source = IERootFSI.SharedInstance });
                this.ContextMenu = IEContextMenuManager.SharedFSIContextMenu;
                if (IELocalRootFSI.SharedInstance != null)
                {
                    // Sets the expanded flag on the local-computer root so that branch starts
                    // open.
                    IELocalRootFSI.SharedInstance.IsExpandedInNavbar = true;
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion               //Constructor

        #region RefreshMethods
        public void Refresh()
        {
            // Calls from worker threads are re-sent synchronously to the UI thread, and the caller
            // waits until the refresh has run.
            if (this.Dispatcher.CheckAccess() == false)    //CheckAccess returns true if you"re on the dispatcher thread
            {
                this.Dispatcher.Invoke(DispatcherPriority.Normal, new RefreshDel(Refresh)); //Invoke our method on the dispatcher thread
                return;
            }

            // Re-reads the bound item view in place without replacing ItemsSource.
            treeViewNavbar.Items.Refresh();
        }

        public static void RefreshAllInstances()
        {
            foreach (IENavbar n in IENavbar.allInstnaces)
            {

                n.Refresh();
            }
        }

        #endregion            //RefreshMethods

        #region Selecting and Expanding FSI
        private void treeViewNavbar_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            string val = treeViewNavbar.SelectedValuePath;

            Console.Out.WriteLine("Selected path {0}", val);
            // NewValue is null when the selection is cleared, and then the window's selected
            // directory is left unchanged.
            IEFileSystemItem item = e.NewValue as IEFileSystemItem;
            if (item != null)
            {
                this.ParentTabItemControl.ParentWindow.SelectedFSIDirectory = item;
            }

            // Playback is stopped on every selection change, even when the new value is not a file
            // system item.
            this.ParentTabItemControl.previewControl.ctrl_mediaPreviewControl.StopPreviewPlayback();
        }

        /// <summary>
        /// Sets the expanded flag on each ancestor up the ParentNode chain, then marks fsi itself
        /// as selected. A null fsi is ignored.
        /// </summary>
        public void SelectFSI(IEFileSystemItem fsi)
        {
            if (fsi == null)
            {
                return;
            }

            // expand it's parent nodes
            for (IEFileSystemItem parent = fsi.ParentNode; parent != null; parent = parent.ParentNode)
            {
                parent.IsExpandedInNavbar = true;
            }
            //selected it
            fsi.IsSelectedInNavbar = true;


        }

        public void ExpandFSI(IEFileSystemItem fsi)
        {
            if (this.Dispatcher.CheckAccess() == false)    //CheckAccess returns true if you"re on the dispatcher thread
            {
                this.Dispatcher.Invoke(DispatcherPriority.Normal, new ExpandDel(ExpandFSI), fsi);
            }
        }

        public static void ExpandFSIInAllInstances(IEFileSystemItem fsi)
        {
            foreach (IENavbar n in IENavbar.allInstnaces)
            {
                n.ExpandFSI(fsi);
            }
        }


        #endregion //Selecting and Expanding FSI
        #region Drag and Drop
        /// <summary>
        /// Same upward walk as in the details list, except it stops at a TreeViewItem and returns
        /// that node's DataContext.
        /// </summary>
        private IEFileSystemItem GetFSIAtPoint(TreeView tree, Point p)
        {
            IEFileSystemItem fsi = null;

            HitTestResult r = VisualTreeHelper.HitTest(tree, p);
            if (r != null)
            {
                DependencyObject obj = r.VisualHit;
                if (obj != null)
                {
                    while (obj != null && obj.GetType() != typeof(TreeViewItem))
                    {
                        obj = VisualTreeHelper.GetParent(obj);
                    }

                    if (obj != null)
                    {
                        fsi = (obj as TreeViewItem).DataContext as IEFileSystemItem;
                    }
                }
            }
            return fsi;
        }

        private Point _mouseStartPoint;

        private void Tree_PreviewMouseLeftButtomDown(object sender, MouseButtonEventArgs e)
        {
            // Records where the press began; the mouse-move handler uses this point to decide what
            // is being dragged.
            _mouseStartPoint = e.GetPosition(this.treeViewNavbar);

            IEDragHelper.Handle_PreviewMouseButtomDown(this.treeViewNavbar, e);
        }

        //Now the prview mouse move event
        private void Tree_MouseMove(object sender, MouseEventArgs e)
        {

            if (e.LeftButton == MouseButtonState.Pressed)
            {
                Point curPoint = e.GetPosition(this.treeViewNavbar);

                // Hit-tests the press point instead of the current pointer position, so the
                // dragged node is the one first clicked even after the pointer has moved off it.
                // Only that single node is dragged; it may be null if the press was on empty
                // space.
                var fsi = GetFSIAtPoint(this.treeViewNavbar, _mouseStartPoint);

                List<IEFileSystemItem> x = new List<IEFileSystemItem>();
                x.Add(fsi);

                IEDragHelper.Handle_OnMouseMove(x, this.treeViewNavbar, e);

            }
        }

        private void treeView_DragOver(object sender, DragEventArgs e)
        {
            Point pt = e.GetPosition(this.treeViewNavbar);
            IEFileSystemItem target = this.GetFSIAtPoint(this.treeViewNavbar, pt);

            // Unlike the details list, target can be null here over empty tree space; IEDragHelper
            // receives it unchanged.
            IEDragHelper.Handle_DragOver(this.treeViewNavbar, target, e);
        }

        internal void OnTreeDrop(object sender, DragEventArgs e)
        {
            Point pt = e.GetPosition(this.treeViewNavbar);
            IEFileSystemItem target = this.GetFSIAtPoint(this.treeViewNavbar, pt);

            IEDragHelper.Handle_OnDrop(target, e);
        }

        internal void OnTreeDragEnter(object sender, DragEventArgs e)
        {
            Point pt = e.GetPosition(this.treeViewNavbar);
            IEFileSystemItem target = this.GetFSIAtPoint(this.treeViewNavbar, pt);

            IEDragHelper.Handle_DragEnter(target, e);
        }


        #endregion //Drag and Drop



        #region context menu
        private void treeViewNavbar_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            Point pt = e.GetPosition(this.treeViewNavbar);
            IEFileSystemItem target = this.GetFSIAtPoint(this.treeViewNavbar, pt);

            if (target != null)
            {
                // Shows the hit node's own menu and updates it with only that node and no parent
                // folder.
                this.treeViewNavbar.ContextMenu = target.ContextMenu;
                IEContextMenuManager.UpdateContextMenuWithFSI(target, null);
            }
            else
            {
                // Empty space shows no context menu.
                this.treeViewNavbar.ContextMenu = null;
            }
        }
        #endregion
    }
}
