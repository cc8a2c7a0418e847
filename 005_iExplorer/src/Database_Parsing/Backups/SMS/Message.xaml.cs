/*
 * Supplies a MessagePart with fixed values: a first, received iMessage text part from "Sender
 * Name" with no linked person. Its date and time strings are read from the current clock each
 * time.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.Database_Parsing.Backups.SMS;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.SMS
{
    /// <summary>
    /// Every override returns a constant, except DateString and TimeString, which format
    /// DateTime.Now when read.
    /// </summary>
    public class MessagePartDesignInstance : MessagePart
    {
        public MessagePartDesignInstance()
        { }

        public override bool IsFirst => true;
        public override bool IsSelf => false;
        public override bool IsIMessage => true;
        public override PartType Type => PartType.Text;
        public override string Text => "Test message.  Please Ignore.";
        public override string DateString => DateTime.Now.ToLongDateString();
        public override string TimeString => DateTime.Now.ToShortTimeString();
        public override string SenderNameString => "Sender Name";

        /// <summary>
        /// The instance's GetType gives the TapbackKind type, and this lists every value of that
        /// enum except None.
        /// </summary>
        private List<TapbackKind> TapBackMessageTypes =>
            TapbackKind.None.GetType().GetEnumValues().Cast<TapbackKind>()
                .Where(x => x != TapbackKind.None).ToList();

        public override ABPerson SenderPerson => null;
    }
}
