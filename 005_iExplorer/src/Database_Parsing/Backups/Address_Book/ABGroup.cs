/*
 * Holds one address-book group: its ID, master flag, name and the people in it.
 */
using System;
using System.Collections.Generic;

namespace iExplorer.Database_Parsing.Backups.Address_Book
{
    public class ABGroup
    {
        public UInt32 ID;
        public Boolean isMaster;
        public String _name;
        public String Name
        {
            get
            {
                return _name;
            }
        }

        /// <summary>
        /// Members returns this same list instance, so changes made through either name are shared.
        /// </summary>
        public List<ABPerson> members = new List<ABPerson>();

        /// <summary>
        /// The group's people (the newer name of members).
        /// </summary>
        public List<ABPerson> Members => members;
    }
}
