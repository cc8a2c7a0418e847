/*
 * Drives a breadcrumb bar whose root crumb lists the shared root's navbar items. Deeper crumbs are
 * filled on demand from the file system item that matches the crumb's display path. Choosing a
 * crumb loads that item's children if needed and makes it the window's selected directory.
 * SetCurrentFSI moves the bar the other way, from an item to a path. The edit box switches between
 * breadcrumb paths and drive-letter or UNC paths. Static methods add or remove root entries on
 * every bar through each bar's own dispatcher.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Animation;
using System.Windows.Shapes;

using Odyssey.Controls;


using iExplorer.Utilities;

namespace iExplorer
{
    /// <summary>
    /// Interaction logic for IEPathControl.xaml
    /// </summary>
    internal partial class IEPathControl : UserControl
    {
        #region properties
        public IETabItemControl ParentTabItemControl { get; set; }
        #endregion //properties
        #region Member varialbes and constructor
        /// <summary>
        /// Each constructed path control is added and never removed; the static Add/Remove methods
        /// loop over this list.
        /// </summary>
        private static List<IEPathControl> _allInstances = new List<IEPathControl>();
        /// <summary>
        /// Remembers that the local root was announced, so bars constructed afterwards can add it
        /// themselves.
        /// </summary>
        private static bool hasAddedLocalRoot = false;
        private static IELocalRootFSI _localRootFSI = null;

        public IEPathControl()
        {
            InitializeComponent();
            // The root crumb lists the root's items (devices, backups, this computer) as the navbar does.
            bar.RootItem.SetBinding(ItemsControl.ItemsSourceProperty, new System.Windows.Data.Binding(nameof(IERootFSI.NavbarChildren)) { Source = IERootFSI.SharedInstance });

            // The list is locked while registering and checking the flag, so a constructor running
            // on another thread does not add to the list at the same time.
            lock (IEPathControl._allInstances)
            {
                IEPathControl._allInstances.Add(this);
                if (IEPathControl.hasAddedLocalRoot)
                {
                    IELocalRootFSI root = IEPathControl._localRootFSI;
                    // Added later through the dispatcher instead of immediately. The Contains
                    // check stops a second copy when AddLocalRootFSI has also queued the same item
                    // for this bar.
                    Dispatcher.BeginInvoke(new Action(delegate
                    {
                        if (!bar.RootItem.Items.Contains(root))
                        {
                            bar.RootItem.Items.Add(root);
                        }
                    }));
                }
            }
        }
        #endregion //member variables and constructor

        #region breadcrumb behavior
        private void BreadcrumbBar_PopulateItems(object sender, BreadcrumbItemEventArgs e)
        {
            BreadcrumbItem item = e.Item;

            // Only empty crumbs are filled, so a crumb that already has children is not looked up
            // again.
            if (item.Items.Count == 0) //Need to populate this node.
            {
                PopulateFolders(item);
                e.Handled = true;
            }            
        }

        /// <summary>
        /// The root crumb's trace value is checked, and it is left empty here because its children
        /// are the root's navbar items, bound in the constructor.
        /// </summary>
        private static void PopulateFolders(BreadcrumbItem item)
        {
            // Obtain the dir.
            BreadcrumbBar bar = item.BreadcrumbBar;
            // The display path of this crumb selects which file system item's children become the
            // dropdown entries.
            string curPath = bar.DisplayPathFromBreadcrmbItem(item, true);
            string traceValue = item.TraceValue;

            // The root crumb stops here because its entries come from the constructor's binding.
            if (traceValue.Equals("iExplorer"))
            {
                return;
            }

            IEFileSystemItem selectedFSI = IEFileSystemItem.GetFileSystemItemWithDisplayPath(curPath);
            if (selectedFSI != null)
            {
                // Items whose NavbarChildren is null leave the crumb empty.
                if (selectedFSI.NavbarChildren != null)
                {
                    foreach (var subfsi in selectedFSI.NavbarChildren)
                    {
                        item.Items.Add(subfsi);
                    }
                }
            }
        }

        //To route between \ and / in the edit mode
        private void BreadcrumbBar_PathConversion(object sender, PathConversionEventArgs e)
        {
            // Display to edit: a leading "Network\" is replaced by a UNC prefix. Example:
            // "Network\srv\share" becomes "srv\share", then "\\srv/share".
            if (e.Mode == PathConversionEventArgs.ConversionMode.DisplayToEdit)
            {
                if (e.DisplayPath.StartsWith(@"iExplorer\", StringComparison.OrdinalIgnoreCase))
                {
                    e.EditPath = e.DisplayPath.Remove(0, 9);
                }
                else if (e.DisplayPath.StartsWith(@"Network\", StringComparison.OrdinalIgnoreCase))
                {
                    String edpath = e.DisplayPath.Remove(0, 8);
                    edpath = @"\\" + edpath.Replace(@"\", @"/");


                    e.EditPath = edpath;
                }
            }
            else
            {
                // Edit to display: a drive-letter path such as "C:\Temp" becomes
                // "\iExplorer\Computer\C:\Temp". A UNC path such as "\\srv/share" becomes
                // "\iExplorer\Network\srv\share". Any other edit text leaves DisplayPath
                // unchanged.
                if (e.EditPath.Length >= 2 && e.EditPath[1] == ':' && char.IsLetter(e.EditPath[0]))
                {
                    e.DisplayPath = @"\iExplorer\Computer\" + e.EditPath;
                }
                else if (e.EditPath.StartsWith(@"\\"))
                {
                    e.DisplayPath = @"\iExplorer\Network\" + e.EditPath.Remove(0, 2).Replace(@"/", @"\");
                }
            }
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            DoubleAnimation iAnimation = new DoubleAnimation(100.0d, new Duration(new TimeSpan(0, 0, 2)));
            // With FillBehavior.Stop the progress value goes back to its base value once the
            // two-second climb to 100 ends.
            iAnimation.FillBehavior = FillBehavior.Stop;

            bar.BeginAnimation(BreadcrumbBar.ProgressValueProperty, iAnimation);
        }

        private void bar_BreadcrumbItemDropDownOpened(object sender, BreadcrumbItemEventArgs e)
        {
            BreadcrumbItem item = e.Item;

            // if the data is the item itself we must not be in the editmode
            // since in that case Data is the textbox
            // when dropdown is opened only need to update in browse mode
            if (!(item.Data is BreadcrumbItem))    
            {
                // Clearing and repopulating each time the dropdown opens picks up children added
                // since the last time it opened.
                item.Items.Clear();
                PopulateFolders(item);
            }
        }

        private void bar_SelectedBreadcrumbChanged(object sender, RoutedEventArgs e)
        {
            // Ignored until the control is loaded, so path changes made while the bar is being set
            // up do not change the window's selection.
            if (IsLoaded)
            {
                String selectedPath = bar.DisplayPathFromBreadcrmbItem(bar.SelectedBreadcrumb, true);
                Console.WriteLine("SELECTED BREAD CRUMB: " + selectedPath);
                var fsi = IEFileSystemItem.GetFileSystemItemWithDisplayPath(selectedPath);
                if (fsi != null)
                {
                    // Children are loaded only when they have never been loaded. An item that is
                    // loading or already loaded is left as it is.
                    if (fsi._childrenAreLoaded == IEFSIChildrenLoadingStatus.NotLoaded)
                    {
                        fsi.LoadChildrenIfNeeded();
                    }
                    this.ParentTabItemControl.ParentWindow.SelectedFSIDirectory = fsi;
                }
                
            }
        }
        #endregion //breadcrumb behavior


        #region utility methods
        public void SetCurrentFSI(IEFileSystemItem fsi) 
        {
            // Converts the item's path to the bar's format. Example: "/iExplorer/Computer" becomes
            // "iExplorer\Computer".
            string path = fsi.DisplayPath.Replace("/", "\\").TrimStart(new char[] { '\\' });
            // Assigns only when the path differs, so setting the current item again does not
            // reassign Path.
            if (bar.Path != path)
            {
                bar.Path = path; 
            }
        }

        /// <summary>
        /// Each bar gets the local root once; bars created later get it when they are constructed.
        /// </summary>
        public static void AddLocalRootFSI(IELocalRootFSI localRootFSI)
        {
            // The static values are set before the loop, so a bar constructed during or after this
            // call still adds the root itself.
            IEPathControl._localRootFSI = localRootFSI;
            IEPathControl.hasAddedLocalRoot = true;
            foreach (IEPathControl pc in IEPathControl._allInstances)
            {
                pc.Dispatcher.BeginInvoke(new Action(delegate
                {
                    if (!pc.bar.RootItem.Items.Contains(localRootFSI))
                    {
                        pc.bar.RootItem.Items.Add(localRootFSI);
                    }
                }));
            }
        }

        public static void AddRootItemWithDevice(IEDeviceRootFSI deviceFSI)
        {
            foreach (IEPathControl pc in IEPathControl._allInstances)
            {
                pc.Dispatcher.BeginInvoke(new Action(delegate
                {
                    // This queues an add on every registered bar.
                    pc.bar.RootItem.Items.Add(deviceFSI);
                }));
            }
        }

        public static void RemoveDeviceRootItem(IEDeviceRootFSI devRootFSI)
        {
            foreach (IEPathControl pc in IEPathControl._allInstances)
            {
                pc.Dispatcher.BeginInvoke(new Action(delegate
                {
                    // Removes the device's entry from each bar on that bar's own dispatcher.
                    pc.bar.RootItem.Items.Remove(devRootFSI);
                }));
            }
        }
        #endregion   
    }
}
