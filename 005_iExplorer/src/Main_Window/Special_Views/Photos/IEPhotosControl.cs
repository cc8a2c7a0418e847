/*
 * Declares IEPhotosControl, an empty class with no members and so no behaviour of its own.
 */
using iExplorer.Database_Parsing.Backups.Photos;
using iExplorer.Main_Window.Special_Views;
using PhoneNumbers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

/* PLACEHOLDER CODE */

namespace iExplorer.Main_Window.Special_Views.Photos
{
  class IEPhotosControl
  {
  }
}
