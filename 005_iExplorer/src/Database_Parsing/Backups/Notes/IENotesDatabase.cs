/*
 * Loads note accounts and their folders from a device backup by reading its cached note databases
 * in a fixed order, then publishes the merged and sorted result through properties that raise
 * change notifications. BeginParsing reads the NoteStore.sqlite store first. If any folder from
 * that store has children, notes.sqlite contributes only its remote accounts and notes.db is not
 * read at all. The notes.sqlite reader is handed the list built so far. A temp folder with a
 * random name is created once, when the type is first used.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using iExplorer.Database_Parsing.Backups.Notes.DB_Reader;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Notes
{
  public class IENotesDatabase : IEBackupParser, IEBackupParserProtocol, INotifyPropertyChanged
  {
    public const string NotesDomain = "AppDomainGroup-group.com.apple.notes";
    public static readonly string NotesTempFolder = Path.Combine(MPUtilities.TempDirectory, Guid.NewGuid().ToString());

    private IEnumerable<NoteAccount> _accounts;
    private IEnumerable<NoteFolder> _folders;

    public IEnumerable<NoteAccount> Accounts
    {
      get
      {
        return this._accounts;
      }

      private set
      {
        if (object.Equals(this._accounts, value))
          return;
        this._accounts = value;
        this.OnPropertyChanged(nameof (Accounts));
      }
    }

    public IEnumerable<NoteFolder> Folders
    {
      get
      {
        return this._folders;
      }

      private set
      {
        if (object.Equals(_folders, value))
          return;
        _folders = value;
        this.OnPropertyChanged(nameof (Folders));
      }
    }

    static IENotesDatabase()
    {
      Directory.CreateDirectory(NotesTempFolder);
    }

    public IENotesDatabase(IEBackupFSI backupRootFSI)
        : base(backupRootFSI)
    {
    }

    public override void BeginParsing()
    {
      List<NoteAccount> source = new List<NoteAccount>();
      bool flag = false;
      string CachedFilePath_iOS9 = BackupRootFSI.GetCachedBackupFile(NotesDomain, "NoteStore.sqlite");
      IOS9DbReader ios9DbReader = new IOS9DbReader(BackupRootFSI, CachedFilePath_iOS9, new NoteDecryptor());
      if (ios9DbReader.DbExists)
      {
        source.AddRange(ios9DbReader.LoadAccountsAndFolders());
        // True when at least one folder from the newer store has ChildrenCount above zero; this
        // decides how the older databases below are read.
        flag = source.SelectMany<NoteAccount, NoteFolder>(a => a.Children).Where<NoteFolder>(f => f.ChildrenCount > 0).Any<NoteFolder>();
      }

      string CachedFilePath_iOS4 = BackupRootFSI.GetCachedBackupFile("HomeDomain", "Library/Notes/notes.sqlite");
      // The reader receives the accounts gathered so far, before its own results are added to that
      // same list.
      IOS4DbReader ios4DbReader = new IOS4DbReader(BackupRootFSI, CachedFilePath_iOS4, source);
      if (ios4DbReader.DbExists)
        source.AddRange(flag ? ios4DbReader.LoadOnlyRemoteAccountsAndFolders() : ios4DbReader.LoadAllAccountsAndFolders());
      else if (!flag)
      {
        string CachedFilePath_Legacy = BackupRootFSI.GetCachedBackupFile("HomeDomain", "Library/Notes/notes.db");
        LegacyDbReader legacyDbReader = new LegacyDbReader(BackupRootFSI, CachedFilePath_Legacy);
        if (legacyDbReader.DbExists)
          source.AddRange(legacyDbReader.LoadAccountsAndFolders());
      }

      // Accounts are sorted by SortName before publishing. Folders is a deferred SelectMany query,
      // so it is evaluated again on each enumeration.
      source.Sort((a, b) => a.SortName.CompareTo(b.SortName));
      this.Accounts = source;
      this.Folders = this.Accounts.SelectMany<NoteAccount, NoteFolder>(a => a.Children);
    }

    public override FileSystemItem GetActiveFSI()
    {
      return this.BackupRootFSI.fsi_Notes;
    }

    [field: NonSerialized]
    public event PropertyChangedEventHandler PropertyChanged;

    public virtual void OnPropertyChanged(string propertyName)
    {
      PropertyChangedEventHandler changedEventHandler = this.PropertyChanged;
      if (changedEventHandler == null)
        return;
      changedEventHandler(this, new PropertyChangedEventArgs(propertyName));
    }
  }
}
