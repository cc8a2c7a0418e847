using System.Collections.Generic;

namespace iExplorer.Database_Parsing.Backups.Notes
{
    /// <summary>
    /// Base of the notes database readers (NoteStore.sqlite of iOS 9 and later, notes.sqlite
    /// before): a folder asks its reader for its notes.
    /// </summary>
    public abstract class NoteDbReader
    {
        public abstract List<Note> LoadNotesForFolder(NoteFolder folder);
    }
}
