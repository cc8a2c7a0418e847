/*
 * A user control whose code-behind only loads its XAML layout. It has no fields, logic or event
 * handlers of its own.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using PhoneNumbers;
using System.Windows.Controls.Primitives;
using iExplorer.Database_Parsing.Backups.Address_Book;

/* PLACEHOLDER CODE */

namespace iExplorer.Main_Window.Special_Views.Photos
{
  public partial class IEPhotosDetailsControl : UserControl
  {
    public IEPhotosDetailsControl()
    {
      this.InitializeComponent();
    }
  }
}
