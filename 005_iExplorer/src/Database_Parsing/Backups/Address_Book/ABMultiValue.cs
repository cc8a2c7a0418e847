/*
 * Represents an address-book property value and turns its label number and stored value into
 * display strings. MVKey looks the label up in one of two label tables on the parent database,
 * chosen by b_isMultiValueLabelEntry. Subclasses replace that lookup with a fixed key name or a
 * lookup by their own key field. In the base class both strings are computed on first read and
 * cached in formatedKey and formatedValue, so later changes to label or value do not show.
 */
using System;
using System.Collections.Generic;

namespace iExplorer.Database_Parsing.Backups.Address_Book
{
    public partial class ABMultiValue
    {
        public const Int32 PropertyEmail = 4;
        public const Int32 PropertyURL = 22;
        public const Int32 PropertyPhone = 3;
        public const Int32 PropertyAddress = 5;
        public const Int32 PropertyAIM = 13;
        public const Int32 PropertyDouble = 12;

        public UInt32 UID;
        public Int32 propertyValue;
        public Int32 identifier;
        public UInt32 label;
        public Object value;
        public List<ABMultiValueEntry> multiEntries;
        public String formatedKey;
        public String formatedValue;
        public Boolean b_isMultiValueLabelEntry;
        /// <summary>
        /// Protected so subclasses can read the same label tables.
        /// </summary>
        protected IEAddressBookDatabase _parentAddressBookDatabase;

        public ABMultiValue(IEAddressBookDatabase parentAddressBookDatabase)
        {
            _parentAddressBookDatabase = parentAddressBookDatabase;
        }

        /// <summary>
        /// Label 0, or a label greater than the chosen table's Count, leaves the key empty. For
        /// example, with five labels, label 5 is looked up and label 6 gives "".
        /// </summary>
        public virtual String MVKey
        {
            get
            {
                if (formatedKey == null)
                {
                    formatedKey = "";
                    if (b_isMultiValueLabelEntry)
                    {
                        if (label != 0 && label <= _parentAddressBookDatabase.multiValueEntryLabels.Count)
                        {
                            formatedKey = _parentAddressBookDatabase.multiValueEntryLabels[label];
                        }
                    }
                    else
                    {
                        if (label != 0 && label <= _parentAddressBookDatabase.multiValueLabels.Count)
                        {
                            formatedKey = _parentAddressBookDatabase.multiValueLabels[label];
                        }
                    }
                }
                return formatedKey;
            }
        }

        /// <summary>
        /// Strings are used as they are, and other non-date values go through ToString. Dates
        /// become short dates in the current culture, but a DateTime with zero ticks, such as
        /// default(DateTime), gives an empty string.
        /// </summary>
        public String MVValue
        {
            get
            {
                if (formatedValue == null)
                {
                    formatedValue = "";
                    if (value.GetType() == typeof(String))
                    {
                        formatedValue = (String)value;
                    }
                    else if (value.GetType() == typeof(DateTime))
                    {
                        var val = (DateTime)value;
                        if (val.Ticks > 0)
                        {
                            formatedValue = val.ToShortDateString();
                        }
                    }
                    else
                    {
                        formatedValue = value.ToString();
                    }
                }
                return formatedValue;
            }
        }
    }

    internal class ABSingleValueProperty : ABMultiValue
    {
        public String keyName;
        public ABSingleValueProperty(IEAddressBookDatabase parentAddressBookDatabase) : base(parentAddressBookDatabase) { }

        /// <summary>
        /// The key is keyName, or empty when keyName is null.
        /// </summary>
        public override String MVKey
        {
            // Unlike the base getter this runs on every read and copies keyName into formatedKey;
            // a null keyName is itself replaced with "".
            get
            {
                if (keyName == null)
                {
                    keyName = "";
                }
                formatedKey = keyName;

                return formatedKey;
            }
        }
    }

    public partial class ABMultiValueEntry : ABMultiValue
    {
        public UInt32 parentID;
        public UInt32 key;
        public ABMultiValueEntry(IEAddressBookDatabase parentAddressBookDatabase) : base(parentAddressBookDatabase) { }

        /// <summary>
        /// Looks key up in the entry label table with no bounds check and caches the result on the
        /// first read.
        /// </summary>
        public override String MVKey
        {
            get
            {
                if (formatedKey == null)
                {
                    formatedKey = _parentAddressBookDatabase.multiValueEntryLabels[key];
                }

                return formatedKey;
            }
        }
    }
}
