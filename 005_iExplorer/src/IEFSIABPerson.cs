/*
 * Presents one address-book contact as a read-only .vcf file item. Nearly every property passes
 * straight through to the wrapped ABPerson. The vCard text from parseVCardText is the file content
 * for both paths out. WriteStream copies it into a caller's stream, for drag-and-drop.
 * CopyFileToPath writes it to a new file on disk. Only the stream path calls the registration
 * check, labelled "Contacts Export".
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;
using iExplorer.Database_Parsing.Backups.Address_Book;
using System.Windows.Media;
using iExplorer.Properties;
using iExplorer.Utilities;

namespace iExplorer
{
    public class IEFSIABPerson : FileSystemItem
    {
        private readonly ABPerson _abperson;

        public ABPerson abPerson
        {
            get { return _abperson; }
        }

        public IEFSIABPerson(IEFSIAddressBookRoot abParent, ABPerson abp) : base(abParent, FSItemType.AddressBookPerson, true)
        {
            _abperson = abp;
        }

        public override bool IsReadOnly
        {
            get { return true; }
        }

        public override string DisplayName
        {
            get
            {
                // Invalid filename characters are stripped from the contact's display name before
                // ".vcf" is appended, so the result can be used as a file name.
                return _abperson.DisplayName.RemoveInvalidFilenameChars() + ".vcf";
            }
        }

        public override ImageSource DisplayImage
        {
            get { return _abperson.Image; }
        }

        public string Name
        {
            get { return _abperson.Name; }
        }

        public string Organization
        {
            get { return _abperson.Organization; }
        }

        public string JobTitle
        {
            get { return _abperson.JobTitle; }
        }

        public string PhoneNumber
        {
            get { return _abperson.PhoneNumber; }
        }

        public string Department
        {
            get { return _abperson.Department; }
        }

        public string Nickname
        {
            get { return _abperson.Nickname; }
        }

        public DateTime? Birthday
        {
            get { return _abperson.Birthday; }
        }

        public string Note
        {
            get { return _abperson.Note; } 
        }

        public DateTime? CreatedAt
        {
            get { return _abperson.CreatedAt; }
        }

        public DateTime? ModifiedAt
        {
            get { return _abperson.ModifiedAt; }
        }

        public List<KeyValuePair<string, CSVContactRecord.Address>> Addresses
        {
            get { return _abperson.Addresses; }
        }

        public List<KeyValuePair<string, String>> Phones
        {
            get { return _abperson.Phones; }
        }

        public List<KeyValuePair<string, String>> Emails
        {
            get { return _abperson.Emails; }
        }

        public List<KeyValuePair<string, string>> URLs
        {
            get { return _abperson.URLs; }
        }

        public List<KeyValuePair<string, DateTime?>> Dates
        {
            get { return _abperson.Dates; } 
        }

        public override void WriteStream(Stream stream)
        {
            // The vCard text is regenerated on every call and encoded as UTF-8 bytes before being
            // copied.
            string vCardText = _abperson.parseVCardText();
            using (var tempMs = new MemoryStream(Encoding.UTF8.GetBytes(vCardText)))
            {
                // Copy the stream to pass to drop folder.
                tempMs?.CopyTo(stream);
            }
            // This check runs only after the bytes have already been copied into the caller's
            // stream.
            RegistrationManager.AssertRegistrationRequired(false, "Contacts Export");
        }

        public override string PreviewPanelTitle1
        {
            get { return this.abPerson.DisplayName; }
        }
        public override string PreviewPanelTitle2
        {
            // Falls back in order: job title, then organization, then phone number. Organization
            // is used only when Name is non-empty. Example: JobTitle null, Name "", Organization
            // "Acme" makes the middle term null, so PhoneNumber is shown. Because ?? skips only
            // null, an empty-string JobTitle is returned as is.
            get { return this.JobTitle ?? (!String.IsNullOrEmpty(Name) ? this.Organization : null) ?? this.PhoneNumber; }
        }

        public override bool HandlesContextMenu_ExportToDestination
        {
            get => true;
        }

        public override void CopyFileToPath(string path, CancellationToken cancelToken)
        {
            // Cancellation is checked once, before any work; the file write itself cannot be
            // interrupted.
            cancelToken.ThrowIfCancellationRequested();
            // An existing file is never overwritten; the call fails with a plain Exception
            // instead.
            if (File.Exists(path))
                throw new Exception("File exists at target path");

            // Creates any missing parent folders. Path.GetDirectoryName returns null for a root
            // path, and CreateDirectory then throws ArgumentNullException.
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllBytes(path, Encoding.UTF8.GetBytes(_abperson.parseVCardText()));
        }
    }
}
