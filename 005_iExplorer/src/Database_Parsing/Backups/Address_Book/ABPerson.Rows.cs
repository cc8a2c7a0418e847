// The newer address book reader builds each person, value and value entry from its database row
// (a column-name dictionary); these are the members it and the contacts views and exports read.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using iExplorer.Utilities;
using PhoneNumbers;

namespace iExplorer.Database_Parsing.Backups.Address_Book
{
    public partial class ABPerson
    {
        /// <summary>
        /// A person from a row of the ABPerson table (dates are seconds since 2001).
        /// </summary>
        public ABPerson(IDictionary<string, object> row, IEAddressBookDatabase parentAddressBookDatabase) : this(parentAddressBookDatabase)
        {
            ID = ParserUtilities.PolishRawSQLUInt(row.ValueOrDefault("ROWID"));
            _firstName = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("First"));
            _lastName = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("Last"));
            _middleName = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("Middle"));
            _organization = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("Organization"));
            _department = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("Department"));
            _note = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("Note"));
            _kind = ParserUtilities.PolishRawSQLUInt(row.ValueOrDefault("Kind"));
            _prefix = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("Prefix"));
            _suffix = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("Suffix"));
            _jobTitle = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("JobTitle"));
            _nickName = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("Nickname"));
            _creationDate = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("CreationDate"));
            _modifiedDate = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("ModificationDate"));
            _birthday = DateFrom2001(row.ValueOrDefault("Birthday")) ?? default(DateTime);
            CreatedAt = DateFrom2001(row.ValueOrDefault("CreationDate"));
            ModifiedAt = DateFrom2001(row.ValueOrDefault("ModificationDate"));
        }

        /// <summary>
        /// A value of seconds since 2001 (a number or its text) as a date; null when there is none.
        /// </summary>
        internal static DateTime? DateFrom2001(object value)
        {
            if (value == null || value is DBNull) return null;
            double seconds;
            if (!double.TryParse(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out seconds)) return null;
            try
            {
                return new DateTime(2001, 1, 1, 0, 0, 0, 0).AddSeconds(seconds);
            }
            catch (ArgumentOutOfRangeException)
            {
                return null;
            }
        }

        public string First => _firstName;
        public string Middle => _middleName;
        public string Last => _lastName;
        public string Prefix => _prefix;
        public string Suffix => _suffix;
        public string Nickname => _nickName;
        public DateTime? CreatedAt { get; }
        public DateTime? ModifiedAt { get; }

        private List<KeyValuePair<string, string>> ValuesOfProperty(int property)
            => _multiValue.Where(x => x.propertyValue == property && !string.IsNullOrEmpty(x.Value))
                .Select(x => new KeyValuePair<string, string>(x.MVKey ?? "", x.Value)).ToList();

        public List<KeyValuePair<string, string>> Phones => ValuesOfProperty(ABMultiValue.PropertyPhone);
        public List<KeyValuePair<string, string>> Emails => ValuesOfProperty(ABMultiValue.PropertyEmail);
        public List<KeyValuePair<string, string>> URLs => ValuesOfProperty(ABMultiValue.PropertyURL);

        /// <summary>
        /// The dates of the card (anniversary, …), stored as seconds since 2001.
        /// </summary>
        public List<KeyValuePair<string, DateTime?>> Dates
            => _multiValue.Where(x => x.propertyValue == ABMultiValue.PropertyDouble)
                .Select(x => new KeyValuePair<string, DateTime?>(x.MVKey ?? "", DateFrom2001(x.value))).ToList();

        /// <summary>
        /// The postal addresses, each made of its value entries (street, city, …).
        /// </summary>
        public List<KeyValuePair<string, CSVContactRecord.Address>> Addresses
            => _multiValue.Where(x => x.propertyValue == ABMultiValue.PropertyAddress && x.multiEntries != null)
                .Select(x => new KeyValuePair<string, CSVContactRecord.Address>(x.MVKey ?? "", new CSVContactRecord.Address(x, _parentAddressBookDatabase))).ToList();

        /// <summary>
        /// The first letters of the first and last names ("AL" for Ann Lee).
        /// </summary>
        public string Initials
            => new[] { _firstName, _lastName }.Where(x => !string.IsNullOrEmpty(x)).Select(x => char.ToUpper(x[0]).ToString()).Join("");

        public ImageSource ThumbnailImage => ImageFromDatabase(true);

        public ImageSource ImageForMessages => ImageFromDatabase(false);

        private ImageSource ImageFromDatabase(bool thumbnail)
        {
            byte[] data;
            try
            {
                data = _parentAddressBookDatabase?.ImageWithRecordID(ID, thumbnail);
            }
            catch (Exception)
            {
                return null;
            }
            if (data == null || data.Length == 0) return null;
            try
            {
                var image = new BitmapImage();
                image.BeginInit();
                image.CacheOption = BitmapCacheOption.OnLoad;
                image.StreamSource = new System.IO.MemoryStream(data);
                image.EndInit();
                image.Freeze();
                return image;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Whether the name, organization, a phone number or an e-mail address holds the text
        /// (case ignored); an empty filter matches everyone.
        /// </summary>
        public bool MatchesFilterText(string filterText)
        {
            if (string.IsNullOrEmpty(filterText)) return true;
            return new[] { DisplayName, _organization, _nickName }.Concat(Phones.Select(x => x.Value)).Concat(Emails.Select(x => x.Value))
                .Any(x => x != null && x.IndexOf(filterText, StringComparison.CurrentCultureIgnoreCase) >= 0);
        }

        public string CSVExportString => CSVContactRecord.GetCSVExportString(this);
    }

    public partial class ABMultiValue
    {
        /// <summary>
        /// A value from a row of the ABMultiValue table.
        /// </summary>
        public ABMultiValue(IDictionary<string, object> row, IEAddressBookDatabase parentAddressBookDatabase) : this(parentAddressBookDatabase)
        {
            UID = ParserUtilities.PolishRawSQLUInt(row.ValueOrDefault("UID"));
            identifier = ParserUtilities.PolishRawSQLInt(row.ValueOrDefault("identifier"));
            label = ParserUtilities.PolishRawSQLUInt(row.ValueOrDefault("label"));
            propertyValue = ParserUtilities.PolishRawSQLInt(row.ValueOrDefault("property"));
            value = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("value"));
            var recordId = row.ValueOrDefault("record_id");
            RecordId = recordId == null || recordId is DBNull ? (long?)null : Convert.ToInt64(recordId);
        }

        /// <summary>
        /// The person the value belongs to.
        /// </summary>
        public long? RecordId { get; }

        public string Value => value?.ToString();

        /// <summary>
        /// The key a phone number or e-mail address is looked up by: a phone number reduced to its
        /// digits without leading '1's (as abPersonWithAddress reduces the number it is asked for),
        /// an address as it is; null for other values.
        /// </summary>
        public string valueAsDictKey
        {
            get
            {
                if (string.IsNullOrWhiteSpace(Value)) return null;
                if (propertyValue == PropertyPhone)
                    return PhoneNumberUtil.IsViablePhoneNumber(Value) ? PhoneNumberUtil.Normalize(Value).TrimStart('1') : Value;
                return propertyValue == PropertyEmail ? Value : null;
            }
        }
    }

    public partial class ABMultiValueEntry
    {
        /// <summary>
        /// A part of a value (street, city, …) from a row of the ABMultiValueEntry table.
        /// </summary>
        public ABMultiValueEntry(IDictionary<string, object> row, IEAddressBookDatabase parentAddressBookDatabase) : base(parentAddressBookDatabase)
        {
            parentID = ParserUtilities.PolishRawSQLUInt(row.ValueOrDefault("parent_id"));
            key = ParserUtilities.PolishRawSQLUInt(row.ValueOrDefault("key"));
            value = ParserUtilities.ConvertSQLToString(row.ValueOrDefault("value"));
        }
    }
}
