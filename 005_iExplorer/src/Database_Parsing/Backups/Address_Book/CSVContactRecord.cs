/*
 * Turns one address-book person into a single CSV row whose column order matches a fixed header.
 * The Person must be set first: every computed property reads it on each access. Slots like
 * EmailAddress2 or OtherPhone are built from the earlier slots, so ToString reads them all again
 * as it fills the row. The nested Address type gathers one address's labelled parts into street,
 * city, state, postal code and country fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using iExplorer.Utilities;

namespace iExplorer.Database_Parsing.Backups.Address_Book
{
    public class CSVContactRecord
    {
        /// <summary>
        /// Must be set before any computed property is read; GetCSVExportString sets it through the
        /// object initializer.
        /// </summary>
        public ABPerson Person { get; set; }
        #region Computed Properties
        public string FirstName => Person.First;
        public string MiddleName => Person.Middle;
        public string LastName => Person.Last;
        public string Title => Person.Prefix;
        public string Suffix => Person.Suffix;
        public string Company => Person.Organization;
        public string Department => Person.Department;
        public string JobTitle => Person.JobTitle;
        public string WebPage => Person.URLs?.FirstOrDefault().Value;
        public string Notes => Person.Note;
        /// <summary>
        /// DateTime.MinValue is treated the same as a null birthday, so the Birthday column comes
        /// out blank for either.
        /// </summary>
        public DateTime? Birthday
        {
            get
            {
                var d = Person.Birthday;
                return d == null || d == DateTime.MinValue ? null : Person.Birthday;
            }
        }
        /// <summary>
        /// Label matching here and below upper-cases the stored key, so "Anniversary" and
        /// "ANNIVERSARY" both match.
        /// </summary>
        public DateTime? Anniversary => Person.Dates?.FirstOrDefault(x => x.Key.ToUpper() == "ANNIVERSARY").Value;
        public string EmailAddress => AllEmails?.FirstOrDefault();
        /// <summary>
        /// Each of the second and third e-mail slots is computed from the slots before it, so
        /// reading EmailAddress3 re-evaluates EmailAddress and EmailAddress2.
        /// </summary>
        public string EmailAddress2 => AllEmails?.FirstOrDefault(x => !x.In(EmailAddress));
        public string EmailAddress3 => AllEmails?.FirstOrDefault(x => !x.In(EmailAddress, EmailAddress2));
        /// <summary>
        /// Not computed from Person; GetCSVExportString never sets it, so the Primary Phone column
        /// is filled only when a caller sets this property.
        /// </summary>
        public string PrimaryPhone { get; set; }
        public string HomePhone => HomePhones?.FirstOrDefault();
        public string HomePhone2 => HomePhones?.FirstOrDefault(x => !x.In(HomePhone));
        public string MobilePhone => MobilePhones?.FirstOrDefault();
        public string BusinessPhone => WorkPhones?.FirstOrDefault();
        public string BusinessPhone2 => WorkPhones?.FirstOrDefault(x => !x.In(BusinessPhone));
        /// <summary>
        /// Takes its candidates from AllPhones, which has no PAGER label, so a pager number can
        /// only appear in the Pager column.
        /// </summary>
        public string OtherPhone => AllPhones?.FirstOrDefault(x => !x.In(HomePhone, HomePhone2, MobilePhone, BusinessPhone, BusinessPhone2));
        public string Pager => Person.Phones?.FirstOrDefault(x => x.Key.ToUpper() == "PAGER").Value;
        public string HomeFax => HomeFaxes?.FirstOrDefault();
        public string BusinessFax => WorkFaxes?.FirstOrDefault();
        public string OtherFax => AllFaxes?.FirstOrDefault(x => !x.In(HomeFax, BusinessFax));
        /// <summary>
        /// Phones labelled CELL, MOBILE or IPHONE all count as mobile, but only the first one is
        /// written to a column.
        /// </summary>
        public List<string> MobilePhones => Person.Phones?.Where(x => x.Key.ToUpper().In("CELL", "MOBILE", "IPHONE")).Select(x => x.Value).ToList().Compact().ToList();
        /// <summary>
        /// The "FAX" and "HOMEFAX" labels (the device's home fax label is HomeFAX) count as a home fax.
        /// "WORKFAX" goes to the business fax.
        /// </summary>
        public List<string> HomeFaxes => Person.Phones?.Where(x => x.Key.ToUpper().In("FAX", "HOMEFAX")).Select(x => x.Value).ToList().Compact().ToList();
        public List<string> WorkFaxes => Person.Phones?.Where(x => x.Key.ToUpper().In("WORKFAX")).Select(x => x.Value).ToList().Compact().ToList();
        public List<string> AllFaxes => Person.Phones?.Where(x => x.Key.ToUpper().In("FAX", "HOMEFAX", "WORKFAX", "OTHERFAX")).Select(x => x.Value).ToList().Compact().ToList();
        public List<string> HomePhones => Person.Phones?.Where(x => x.Key.ToUpper().In("HOME")).Select(x => x.Value).ToList().Compact().ToList();
        public List<string> WorkPhones => Person.Phones?.Where(x => x.Key.ToUpper().In("WORK")).Select(x => x.Value).ToList().Compact().ToList();
        public List<string> AllPhones => Person.Phones?.Where(x => x.Key.ToUpper().In("WORK", "HOME", "CELL", "MOBILE", "IPHONE", "OTHER")).Select(x => x.Value).ToList().Compact().ToList();
        public List<string> AllEmails => Person.Emails?.Select(x => x.Value).ToList();
        // The person's addresses are built anew on each read: the row reads them once, so the Other
        // address can tell the Home and Business ones apart (it took the Home address again).
        private List<KeyValuePair<string, Address>> _addresses;
        /// <summary>
        /// Filled on the first read and kept for the life of this record.
        /// </summary>
        private List<KeyValuePair<string, Address>> Addresses => _addresses ?? (_addresses = Person.Addresses);
        public Address HomeAddress => Addresses?.FirstOrDefault(x => x.Key.ToUpper() == "HOME").Value;
        public Address BusinessAddress => Addresses?.FirstOrDefault(x => x.Key.ToUpper() == "WORK").Value;
        /// <summary>
        /// Reads HomeAddress and BusinessAddress, so it must use the same cached list for its
        /// comparison to line up with those two.
        /// </summary>
        public Address OtherAddress => Addresses?.FirstOrDefault(x => !x.Value.In(HomeAddress, BusinessAddress)).Value;
        #endregion
        /// <summary>
        /// Gives 44 column names that line up one for one with the values ToString writes; a column
        /// added to one list must be added at the same position in the other.
        /// </summary>
        public static string HeaderString => IEBackupUtilities.JoinValuesAsCSVRow("First Name", "Middle Name", "Last Name", "Title", "Suffix", "Web Page", "Birthday", "Anniversary", "Notes",
                                                                                  "E-mail Address", "E-mail 2 Address", "E-mail 3 Address", "Primary Phone", "Home Phone", "Home Phone 2", "Mobile Phone", "Pager", "Home Fax",
                                                                                  "Home Street", "Home Street 2", "Home City", "Home State", "Home Postal Code", "Home Country", "Business Phone", "Business Phone 2", "Business Fax",
                                                                                  "Company", "Job Title", "Department", "Business Street", "Business Street 2", "Business City", "Business State", "Business Postal Code", "Business Country",
                                                                                  "Other Phone", "Other Fax", "Other Street", "Other Street 2", "Other City", "Other State", "Other Postal Code", "Other Country");
        /// <summary>
        /// Builds a throwaway record per person, so the cached address list is never shared between
        /// people.
        /// </summary>
        public static string GetCSVExportString(ABPerson person) => new CSVContactRecord { Person = person }.ToString();
        /// <summary>
        /// Dates use ToShortDateString, which follows the current culture, and missing dates or
        /// address parts become empty strings.
        /// </summary>
        public override string ToString() => IEBackupUtilities.JoinValuesAsCSVRow(FirstName, MiddleName, LastName, Title, Suffix, WebPage, Birthday?.ToShortDateString() ?? "", Anniversary?.ToShortDateString() ?? "",
                                                                                  Notes, EmailAddress, EmailAddress2, EmailAddress3, PrimaryPhone, HomePhone, HomePhone2, MobilePhone, Pager, HomeFax,
                                                                                  HomeAddress?.Street ?? "", HomeAddress?.Street2 ?? "", HomeAddress?.City ?? "", HomeAddress?.State ?? "", HomeAddress?.PostalCode ?? "", HomeAddress?.Country ?? "", BusinessPhone, BusinessPhone2, BusinessFax,
                                                                                  Company, JobTitle, Department, BusinessAddress?.Street ?? "", BusinessAddress?.Street2 ?? "", BusinessAddress?.City ?? "", BusinessAddress?.State ?? "", BusinessAddress?.PostalCode ?? "", BusinessAddress?.Country ?? "",
                                                                                  OtherPhone, OtherFax, OtherAddress?.Street ?? "", OtherAddress?.Street2 ?? "", OtherAddress?.City ?? "", OtherAddress?.State ?? "", OtherAddress?.PostalCode ?? "", OtherAddress?.Country ?? "");
        public class Address
        {
            public Address()
            {
            }

            /// <summary>
            /// Each entry's key is an index into the database's label table, and the label is
            /// upper-cased before matching. Labels other than the five handled ones are ignored,
            /// and a repeated label overwrites the earlier value.
            /// </summary>
            public Address(ABMultiValue mv, IEAddressBookDatabase db)
            {
                foreach (var multi in mv.multiEntries)
                {
                    var key = db.multiValueEntryLabels[multi.key].ToUpper();
                    switch (key)
                    {
                        case "COUNTRY":
                            Country = multi.Value;
                            break;
                        case "STREET":
                            // For "1 Main St\nApt 2\nRear", Street becomes "1 Main St" and Street2
                            // becomes "Apt 2 Rear": every line after the first is joined with
                            // single spaces.
                            var lines = multi.Value.Split(new char[] { '\n' });
                            Street = lines[0];
                            if (lines.Length > 1) Street2 = string.Join(" ", lines.Skip(1).ToArray());
                            break;
                        case "ZIP":
                            PostalCode = multi.Value;
                            break;
                        case "CITY":
                            City = multi.Value;
                            break;
                        case "STATE":
                            State = multi.Value;
                            break;
                    }
                }
            }
            public string Street { get; set; }
            public string Street2 { get; set; }
            public string City { get; set; }
            public string State { get; set; }
            public string PostalCode { get; set; }
            public string Country { get; set; }
            /// <summary>
            /// Joins City and State with ", " after passing them through Compact.
            /// </summary>
            public string CityState => new List<string>() { City, State }.Compact().Join(", ");
            /// <summary>
            /// Builds the street lines, a city-state-plus-postal-code line joined with a space, and
            /// Country as separate lines joined with "\r\n", passing each list through Compact
            /// first.
            /// </summary>
            public string PrettyAddress => new List<string>() { Street, Street2, new List<string>() { CityState, PostalCode }.Compact().Join(" "), Country }.Compact().Join("\r\n");
        }
    }
}
