/*
 * Defines the "Add Account" entry in the iCloud section of the navbar. When clicked, it asks its
 * parent node to create a new account, waits for the tree's next layout pass, then opens that
 * account and puts it into edit mode in the navbar.
 */
namespace iExplorer
{
    class IEICloudAddAccountFSI : FileSystemItem
    {
        public IEICloudAddAccountFSI(FileSystemItem parentFSI) : base(parentFSI, FSItemType.ICloudAccount, null, "Add Account", false)
        { }

        public override NavbarIconType NavbarIcon
        {
            get
            {
                return NavbarIconType.Add;
            }
        }

        public override bool HasSpecialNavbarAction
        {
            get
            {
                return true;
            }
        }

        public override void PerformSpecialNavbarAction(Controls.Navbar navbar)
        {
            // The parent must be an IEICloudBackupAccessFSI; any other parent makes this cast
            // throw InvalidCastException.
            var newAccount = ((IEICloudBackupAccessFSI)this.ParentNode).AddNewAccount();

            // The handler is declared before it is assigned so the lambda can unsubscribe itself.
            // It therefore runs only once, on the first layout pass after the account is added.
            System.EventHandler layoutUpdatedHandler = null;
            layoutUpdatedHandler = (sender, e) =>
            {
                navbar.treeViewNavbar.LayoutUpdated -= layoutUpdatedHandler;
                newAccount.ActivateDirectory(false);
                newAccount.IsEditingInNavbar = true;
            };
            navbar.treeViewNavbar.LayoutUpdated += layoutUpdatedHandler;
        }
    }
}
