/*
 * Creates one button in the backup overview for a single IEOverViewButtonType. Its text, rollover
 * text, background brush and icon all come from static IEDeviceOverviewButtonItem lookups keyed by
 * that type. A click hands the type back to the owning BackupOverviewControl through
 * deviceOverviewButtonPressed.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Media;
using iExplorer.Utilities;

using MahApps.Metro.IconPacks;
namespace iExplorer.Main_Window.Special_Views.Device_Overview
{
  public partial class BackupOverviewButtonItem : UserControl
  {
    public IEOverViewButtonType _btnType;

    // parent control
    private BackupOverviewControl _parentBackupOverviewControl;

    public string ButtonText => IEDeviceOverviewButtonItem.ButtonTextWithType(_btnType);
    public string RolloverText => IEDeviceOverviewButtonItem.RolloverTextWithType(_btnType);

    List<IEDeviceOverviewButtonItem> buttonList = new List<IEDeviceOverviewButtonItem>();

    public BackupOverviewButtonItem(IEOverViewButtonType btnType, BackupOverviewControl backupOverviewCtrl)
    {
      _btnType = btnType;
      // button1 exists only after the XAML is loaded, so its accessibility name is set after this
      // call.
      InitializeComponent();
      _parentBackupOverviewControl = backupOverviewCtrl;

      // assign accessibility name
      AutomationProperties.SetName(button1, ButtonText);

      // Gives each button a distinct name from the enum's integer value, for example
      // BackupButton_3.
      this.Name = "BackupButton_" + ((int)btnType).ToString();
    }

    private void button1_Click(object sender, RoutedEventArgs e)
    {
      _parentBackupOverviewControl.deviceOverviewButtonPressed(_btnType);
    }

    public Brush BackgroundBrush
    {
      get
      {
        // The lookup's colour text gets a "#" prefix and is parsed by BrushConverter, creating a
        // new brush on every read.
        return new BrushConverter().ConvertFrom("#" + IEDeviceOverviewButtonItem.BackgroundColorForBtnType(_btnType)) as Brush;
      }
    }

    public object IconPackObject
    {
      get
      {
        // A material icon is preferred; faIconWithButtonType is used only when the type has none.
        var materialIcon = IEDeviceOverviewButtonItem.materialIconWithButtonType(_btnType);
        if (materialIcon != null)
        {
          return materialIcon;
        }

        return IEDeviceOverviewButtonItem.faIconWithButtonType(_btnType);
      }
    }

    /// <summary>
    /// Gives the runtime type name of whichever icon object IconPackObject returned.
    /// </summary>
    public string IconPackObjectType => IconPackObject.GetType().Name;
  }
}
