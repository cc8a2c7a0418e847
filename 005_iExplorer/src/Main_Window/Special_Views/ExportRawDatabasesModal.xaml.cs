/*
 * A modal that lists raw database files in titled groups and lets the user reveal each one. Groups
 * cover device media files, backup status files, and databases inside a backup. DBCollections
 * rebuilds every group and row on each read, and leaves out the media group when no device root is
 * active. Show opens the modal as the main window's MDDialog. Reveal and export work runs on
 * background tasks, and the modal then clears IsOpen.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using iExplorer.Utilities;
using iExplorer.Utilities.Alert;
using Path = System.IO.Path;
using System.Windows.Documents;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Security.Permissions;

namespace iExplorer.Main_Window.Special_Views
{
  public partial class ExportRawDatabasesModal : UserControl, INotifyPropertyChanged
  {
    /// <summary>
    /// Backing field for IsOpen, which notifies bindings when it changes.
    /// </summary>
    private bool _IsOpen;
    private IEMainWindow _ParentWindow;

    #region — Data Models —
    
    /// <summary>
    /// One listed database row. What Path means depends on DatabaseType: a path in the device media
    /// tree, a path joined to the backup folder, or a path in the backup explorer tree.
    /// </summary>
    public class RawDatabaseInfo
    {
      public RawDatabaseType DatabaseType { get; set; }
      public string Path { get; set; }
      public string Description { get; set; }

      public void Export()
      {
      }
      
      public void Reveal()
      {
        switch (DatabaseType)
        {
          case RawDatabaseType.Media:
            // Media rows are looked up under the device's media item and opened there. Any missing
            // link in the chain makes this do nothing.
            FileSystemItem.ActiveFSI?.DeviceRootFSI?.FSIMedia.ChildWithPath(Path)?.ActivateDirectory();
            break;
          case RawDatabaseType.BackupStatus:
            // Backup status files live directly in the backup folder. They are shown in Explorer
            // only if the combined path exists on disk; otherwise nothing happens.
            var filePath = FileSystemItem.ActiveFSI?.BackupRootFSI?.Backup?.Location.PathCombine(Path);
            if ( filePath != null && File.Exists(filePath) )
              MPUtilities.RevealInExplorer(filePath);
            break;
          case RawDatabaseType.ContainedInBackup:
            // An encrypted backup, one that needs a password, cannot be browsed. The alert is
            // awaited synchronously before the view moves to the backup root instead.
            var isEncrypted = FileSystemItem.ActiveFSI?.BackupRootFSI?.Backup?.RequiresPassword == true;
            if ( isEncrypted )
            {
              var alert = new Alert()
              {
                Title = "Backup Decryption Required",
                Text = "This file is contained within an encrypted backup.  The backup must be decrypted prior to revealing or exporting the file.",
              };
              // Wait blocks the calling thread. Reveal_Click runs Reveal on a background task, so
              // the blocked thread is not the UI thread.
              alert.ShowAsync().Wait();
              
              FileSystemItem.ActiveFSI?.BackupRootFSI?.ActivateDirectory(false);
              break;
            }

            // An unencrypted backup is opened at the matching child in the backup explorer tree.
            FileSystemItem.ActiveFSI?.BackupRootFSI?.fsi_BackupExplorer.ChildWithPath(Path)?.ActivateDirectory();
            break;
        }
      }
      
    }

    /// <summary>
    /// One titled group of rows in the modal.
    /// </summary>
    public class RawDatabaseCollection
    {
      public string Description { get; set; }
      public List<RawDatabaseInfo> Content { get; set; }
    }

    public enum RawDatabaseType
    {
      Media,
      BackupStatus,
      ContainedInBackup,
    }
    #endregion
    
    public ExportRawDatabasesModal()
    {
      InitializeComponent();
    }
    
    public bool IsOpen
    {
      get { return _IsOpen; }
      set {
        // Assigning the current value raises no notification.
        if (_IsOpen == value)
          return;
        _IsOpen = value;
        OnPropertyChanged(nameof(IsOpen));
      }
    }

    public IEMainWindow ParentWindow
    {
      get => _ParentWindow;
      set {
        if (object.Equals(_ParentWindow, value))
          return;
        _ParentWindow = value;
        OnPropertyChanged(nameof(ParentWindow));
      }
    }
    /// <summary>
    /// IsOpen is set first. The modal is then placed as the dialog of whichever main window
    /// ShowAnyWindow returns, and that window is focused.
    /// </summary>
    public void Show()
    {
      IsOpen = true;
      ParentWindow = IEMainWindow.ShowAnyWindow();
      ParentWindow.MDDialog = this;
      MPUtilities.FocusOnMainWindow();
    }

    public static List<RawDatabaseCollection> DBCollections
    {
      get
      {
        // A null ActiveFSI also counts as no device root, leaving only the two backup groups.
        if( FileSystemItem.ActiveFSI?.DeviceRootFSI == null )
        {
          return new List<RawDatabaseCollection>()
          {
            BackupStatusDBCollection, 
            BackupContainedDBCollection,
          };
        }
        else
        {
          return new List<RawDatabaseCollection>()
          {
            MediaDBCollection,
            BackupStatusDBCollection, 
            BackupContainedDBCollection,
          };
        }
      }
    }
    
    private static RawDatabaseCollection MediaDBCollection
    {
      // Each collection property builds fresh objects on every read, so edits to a returned list
      // never reach later reads.
      get => new RawDatabaseCollection()
      {
        Description = "Media (accessed through com.apple.afc)",
        Content = MediaDatabases
      };
    }
    
    private static RawDatabaseCollection BackupStatusDBCollection
    {
      get => new RawDatabaseCollection()
      {
        Description = "Device Backup Status and File Structure",
        Content = BackupStatusDatabases,
      };
    }
    
    private static RawDatabaseCollection BackupContainedDBCollection
    {
      get => new RawDatabaseCollection()
      {
        Description = "Databases Contained in Device Backup",
        Content = ContainedInBackupDatabases,
      };
    }

    /// <summary>
    /// Paths in the device media tree, resolved by RawDatabaseInfo.Reveal under the device root's
    /// media item.
    /// </summary>
    public static List<RawDatabaseInfo> MediaDatabases
    {
      get => new List<RawDatabaseInfo>()
      {
        new RawDatabaseInfo()
        {
          Path = "/iTunes_Control/iTunes/MediaLibrary.sqlitedb",
          Description = "Contains data about music, playlists and more",
          DatabaseType = RawDatabaseType.Media,
        },
        new RawDatabaseInfo()
        {
          Path = "/PhotoData/Photos.sqlite",
          Description = "Contains photo and thumbnail data",
          DatabaseType = RawDatabaseType.Media,
        },
      };
    }
    
    /// <summary>
    /// Paths joined to the backup's folder location on disk.
    /// </summary>
    public static List<RawDatabaseInfo> BackupStatusDatabases
    {
      get => new List<RawDatabaseInfo>()
      {
        new RawDatabaseInfo()
        {
          Path = "/Manifest.db",
          Description = "Describes the files and folders within the backup data",
          DatabaseType = RawDatabaseType.BackupStatus,
        },

        new RawDatabaseInfo()
        {
          Path = "/Manifest.plist",
          Description = "Describes the contents of the backup data",
          DatabaseType = RawDatabaseType.BackupStatus,
        },
        
        new RawDatabaseInfo()
        {
          Path = "/Info.plist",
          Description = "Describes the status of the backup",
          DatabaseType = RawDatabaseType.BackupStatus,
        },
      };
    }

    /// <summary>
    /// Paths inside the backup explorer tree. They are reachable only when the backup is not
    /// encrypted.
    /// </summary>
    public static List<RawDatabaseInfo> ContainedInBackupDatabases
    {
      get => new List<RawDatabaseInfo>()
      {
        new RawDatabaseInfo()
        {
          Path = "/Home/Library/AddressBook/AddressBook.sqlitedb",
          Description = "Address book database",
          DatabaseType = RawDatabaseType.ContainedInBackup,
        },

        new RawDatabaseInfo()
        {
          Path = "/Home/Library/SMS/sms.db",
          Description = "Messages database",
          DatabaseType = RawDatabaseType.ContainedInBackup,
        },

        new RawDatabaseInfo()
        {
          Path = "/Home/Library/Calendar/Calendar.sqlitedb",
          Description = "Calendar database",
          DatabaseType = RawDatabaseType.ContainedInBackup,
        },

        new RawDatabaseInfo()
        {
          Path = "/Home/Library/Notes/notes.sqlite",
          Description = "Notes database",
          DatabaseType = RawDatabaseType.ContainedInBackup,
        },

        new RawDatabaseInfo()
        {
          Path = "/Home/Library/Voicemail/voicemail.db",
          Description = "Voicemail database",
          DatabaseType = RawDatabaseType.ContainedInBackup,
        },
        
        new RawDatabaseInfo()
        {
          Path = "/Home/Library/CallHistoryDB/CallHistory.storedata",
          Description = "Call History database",
          DatabaseType = RawDatabaseType.ContainedInBackup,
        },
        
        new RawDatabaseInfo()
        {
          Path = "/Home/Library/Safari/Bookmarks.db",
          Description = "Safari Bookmarks",
          DatabaseType = RawDatabaseType.ContainedInBackup,
        },
        
        new RawDatabaseInfo()
        {
          Path = "/App/com.apple.mobilesafari/Library/Safari/History.db",
          Description = "Safari History",
          DatabaseType = RawDatabaseType.ContainedInBackup,
        },
      };
    }

    private void Reveal_Click(object sender, RoutedEventArgs e)
    {
      // The row's DataContext is its RawDatabaseInfo. If it is not one, info is null and the task
      // only closes the modal.
      var info = (sender as Button).DataContext as RawDatabaseInfo;

      // Reveal can block on an alert, so it runs off the UI thread. The modal closes from that
      // task only after Reveal returns.
      Task.Factory.StartNew( () =>
      {
        info?.Reveal();

        IsOpen = false;
      });
    }
    
    /// <summary>
    /// Only an encrypted backup is acted on. It shows the decryption alert, then moves the view to
    /// the backup root.
    /// </summary>
    private void ExportAll() 
    {
      // hold code execution if this file is contained within an encrypted backup
      var isEncrypted = FileSystemItem.ActiveFSI?.BackupRootFSI?.Backup?.RequiresPassword == true;
      if ( isEncrypted )
      {
        var alert = new Alert()
        {
          Title = "Backup Decryption Required",
          Text = "This file is contained within an encrypted backup.  The backup must be decrypted prior to revealing or exporting the file.",
        };
        alert.ShowAsync().Wait();
        FileSystemItem.ActiveFSI?.BackupRootFSI?.ActivateDirectory(false);
        return; 
      }
    }

    private void ExportAll_Click(object sender, RoutedEventArgs e)
    {
      // The export is started without waiting for it, and the modal closes at once.
      Task.Factory.StartNew(ExportAll);
      IsOpen = false;
    }

    private void Export_Click(object sender, RoutedEventArgs e)
    {
    }
    
    private void Close_Click(object sender, RoutedEventArgs e)
    {
      IsOpen = false;
    }

    /// <summary>
    /// Keeps the event's delegate field out of serialization.
    /// </summary>
    [field: NonSerialized]
    public event PropertyChangedEventHandler PropertyChanged;

    public virtual void OnPropertyChanged(string propertyName)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
  }

}
