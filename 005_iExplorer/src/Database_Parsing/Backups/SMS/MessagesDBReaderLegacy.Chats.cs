using System;
using System.Collections.Generic;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    public partial class MessagesDBReaderLegacy
    {
        /// <summary>
        /// Databases without a handle table (before iOS 6) are not read: their conversation class,
        /// ChatLegacy, has no implementation in the program.
        /// </summary>
        public List<Chat> ReadChats()
            => throw new NotSupportedException("Messages of backups made before iOS 6 can't be read.");
    }
}
