/*
 * An address book contact is shown as a read-only .vcf file item. DisplayName and DisplayImage
 * come from the wrapped ABPerson, and setters for them are ignored. The preview pane gets labelled
 * lines built from the contact's plain fields and its multi-value data. Dragging writes the
 * contact's vCard text as UTF-8 into the target stream. When the app is not registered, the
 * registration dialog is also queued on the UI thread.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Web;
using System.Windows.Media;
using System.Windows.Threading;
using iExplorer.Database_Parsing.Backups.Address_Book;
using iExplorer.File_System_Item.DragAndDrop;
using iExplorer.Utilities;

namespace iExplorer
{
    class IEFSIABPerson : IEFileSystemItem
    {
        private readonly ABPerson _abperson;

        public ABPerson abPerson
        {
            get { return _abperson; }
        }

        /// <summary>
        /// The dialog is created on first need and reused on later drags.
        /// </summary>
        private IERegisterWindowDialog regDLG;

        //
        // Constructor
        //
        public IEFSIABPerson(IEFSIAddressBookRoot abParent, ABPerson abp)
            : base(abParent, FSItemType.AddressBookPerson, isFolderAndIsReal: true)
        {
            _abperson = abp;
        }

        //
        // Override properties that affect display and editing
        //
        public override bool IsReadOnly()
        {
            return true;
        }

        public override string DisplayName
        {
            get
            {
                // Get rid of invalid characters in the name.
                string rawName = MPUtilities.RemoveInvalidFileSystemCharactersFromFileName(_abperson.DisplayName);

                // Now make sure the name has a vcf extension.
                string fileName = rawName + ".vcf";
                // The ".vcf" is appended after cleaning, so the extension itself never passes
                // through the character filter.
                return fileName;
            }
            set
            {
                // We're not allowing renaming, so we just ignore this for now
            }
        }

        public override ImageSource DisplayImage
        {
            get
            {
                return _abperson.Image;
            }
            set
            {
                // We're not going to be able to change the source
            }
        }

        public string Organization
        {
            get
            {
                return _abperson.Organization;
            }
        }

        public string JobTitle
        {
            get
            {
                return _abperson.JobTitle;
            }
        }

        public string PhoneNumber
        {
            get
            {
                return _abperson.PhoneNumber;
            }
        }

        //
        // Preview details for IEFSIABPerson
        //

        private void AddValueToPreviewDetailsList(List<IEPreviewDetailsBindingItem> l, string name, string value)
        {
            // Empty or null values add no row, so missing fields leave no blank lines.
            if (String.IsNullOrEmpty(value))
                return;
            // A label gets a colon only when present, e.g. "Note" becomes "Note:". An empty label
            // stays empty, which is used for the unlabelled second address line.
            if (!String.IsNullOrEmpty(name))
                name += ":";
            l.Add(new IEPreviewDetailsBindingItem(name, value));
        }

        public override List<IEPreviewDetailsBindingItem> GetPreviewDetailsBindingItems()
        {
            List<IEPreviewDetailsBindingItem> l = new List<IEPreviewDetailsBindingItem>();
            // Rows appear in call order: job and organization, then multi-value lines, then
            // addresses, then the remaining fields and dates.
            AddValueToPreviewDetailsList(l, "Job Title"    , _abperson.JobTitle);
            AddValueToPreviewDetailsList(l, "Organization" , _abperson.Organization);

            // Add all the ABMultiValue values first, because they seem to often include a 'label' value.
            // If we do the ABMultiValueEntries first, we'll have a bunch of 'work, home, anniversary'
            // labels at the start of each line with nothing attached
            foreach (ABMultiValue mv in _abperson._multiValue)
                if (!String.IsNullOrEmpty(mv.MVValue))
                    AddValueToPreviewDetailsList(l, mv.MVKey, mv.MVValue);

            // Now add those ABMultiValueEntries
            String address = null;
            String city = null;
            String state = null;
            String zip = null;
            foreach (ABMultiValue mv in _abperson._multiValue)
            {
                // The address parts are reset for each multi-value, so parts from two different
                // entries are never joined.
                address = null;
                city = null;
                state = null;
                zip = null;

                if (mv.multiEntries != null)
                {
                    foreach (ABMultiValueEntry mve in mv.multiEntries)
                    {
                        // Keys 3, 4, 5 and 7 are held back as address, zip, city and state. Keys 6
                        // and 8 are never shown, and every other key is listed as its own row.
                        if (mve.key == 3)
                            address = mve.MVValue;
                        if (mve.key == 4)
                            zip     = mve.MVValue;
                        if (mve.key == 5)
                            city    = mve.MVValue;
                        // The else-if belongs only to this key-7 test, so keys 3, 4 and 5 also
                        // reach it; the != checks keep them out.
                        if (mve.key == 7)
                            state   = mve.MVValue;
                        else if (mve.key != 3 &&
                           mve.key != 4 &&
                           mve.key != 5 &&
                           mve.key != 4 &&
                           mve.key != 6 &&
                           mve.key != 8)
                           AddValueToPreviewDetailsList(l, mve.MVKey, mve.MVValue);
                    }

                    // The address is shown only when all four parts are present; if one is
                    // missing, none of them appear.
                    if (!String.IsNullOrEmpty(address) &&
                        !String.IsNullOrEmpty(zip) &&
                        !String.IsNullOrEmpty(city) &&
                        !String.IsNullOrEmpty(state))
                    {
                        AddValueToPreviewDetailsList(l, "Address", address);
                        // For example, city "X", state "Y" and zip "Z" give "X, Y Z".
                        AddValueToPreviewDetailsList(l, "", city + ", " + state + " " + zip);
                    }
                }
            }

            AddValueToPreviewDetailsList(l, "Department", _abperson.Department);
            AddValueToPreviewDetailsList(l, "Nickname", _abperson.NickName);
            AddValueToPreviewDetailsList(l, "Birthday", _abperson.Birthday);
            AddValueToPreviewDetailsList(l, "Note", _abperson.Note);
            
            // The stored value goes through Convert.ToInt64 and the MPUtilities helper. The long
            // date string is never empty, so Created and Modified rows always appear unless the
            // conversion throws.
            DateTime theTime = MPUtilities.ConvertSecondsFrom2001ToDateTime(Convert.ToInt64(_abperson.CreationDate));
            AddValueToPreviewDetailsList(l, "Created", theTime.ToLongDateString());

            theTime = MPUtilities.ConvertSecondsFrom2001ToDateTime(Convert.ToInt64(_abperson.ModificationDate));
            AddValueToPreviewDetailsList(l, "Modified", theTime.ToLongDateString());

            return l;
        }

        //
        // WriteStream, used for dragging the ABPerson to the desktop. Need to return a stream that contains the entire vCard text for the ABPerson.
        //
        public override void WriteStream(Stream stream)
        {
            string vCardString = _abperson.parseVCardText();
            // The whole vCard is built in memory before copying, so the target stream receives it
            // in one CopyTo call.
            MemoryStream m = new MemoryStream(UTF8Encoding.UTF8.GetBytes(vCardString));
            if (m != null)
            {
                m.CopyTo(stream);
                m.Close();
            }

            // This check runs after the data is written, so an unregistered drag still delivers
            // the file.
            if (IERegistrationManager.RegistrationStatus != IERegistrationManager.IERegistrationStatus.IsRegistered)
            {
                Dispatcher MyDispatcher = IEMainWindow.ActiveWindow.Dispatcher;

                // BeginInvoke queues the dialog on the main window's thread and returns at once,
                // so WriteStream does not wait for the dialog to close.
                MyDispatcher.BeginInvoke(new Action(() =>
                {
                    if(regDLG == null)
                        regDLG = new IERegisterWindowDialog();
                    
                    regDLG.ShowModalWithTimer();
                    
                }));
            }
        }


    } // end IEFSIABPerson
} // end namespace iExplorer
