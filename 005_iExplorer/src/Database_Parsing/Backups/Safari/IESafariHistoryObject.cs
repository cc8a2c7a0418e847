/*
 * Plain holder for one history entry: title, URL, visit count and optional last visit.
 */
using System;

namespace iExplorer.Database_Parsing.Backups.Safari {
    public class IESafariHistoryObject {
        public String title = "";
        public String url = "";
        public int visitCount = 0;
        public DateTime? lastVisitedDate = null;
    }
}
