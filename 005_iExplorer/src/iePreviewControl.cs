/*
 * Shows a preview for one selected file-system item. PreviewFileSystemItem skips the work when
 * given the object already shown, while RefreshFileSystemItemPreview always reloads. Both go
 * through SetPreviewToFSI, which stores the item and stops any running playback. It may show a
 * "Loading preview" status, fills the title labels and details list, then hands the item to the
 * embedded media preview control. How the titles are laid out depends on the item's type.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;

using Selmelin;
using iExplorer.Database_Parsing.Backups.Voicemail;

namespace iExplorer
{
	/// <summary>
	/// Interaction logic for iePreviewControl.xaml
	/// </summary>
	public partial class IEPreviewControl : System.Windows.Controls.UserControl
	{
		/// <summary>
		/// The item now shown; null before the first preview or after a null item is passed in, in
		/// which case nothing else is updated.
		/// </summary>
		IEFileSystemItem _currentFSI;

		public IEPreviewControl()
			: base()
		{
			this.InitializeComponent();
			// Gives the embedded media control a back-reference to this control.
			this.ctrl_mediaPreviewControl.SetParentPreviewControl(this);
		}

		private void UpdatePreviewLabelsWithFSI()
		{
			// Reads _currentFSI, so it must already be set and non-null; SetPreviewToFSI does this
			// before calling here.
			IEFileSystemItem fsi = this._currentFSI;
			this.UpdateTitleTextWithFSI(fsi);

			this.ctrl_mediaPreviewControl.lv_InfoListView.ItemsSource
				= fsi.GetPreviewDetailsBindingItems();

			// Setting each width to 0 and then NaN makes the GridView measure auto-sized columns
			// again for the new items; assigning NaN alone would be no change if the width is
			// already NaN.
			foreach(GridViewColumn column in this.ctrl_mediaPreviewControl.grd_InfoGrid.Columns)
			{
				column.Width = 0;
				column.Width = Double.NaN;
			}
		}
		/// <summary>
		/// Sets the titles for the MediaView area.
		/// </summary>
		/// <param name="fsi"></param>
		private void UpdateTitleTextWithFSI(IEFileSystemItem fsi)
		{
			// Defaults are centered text and a visible media area; the branches below override
			// text, alignment or visibility per item type.
			this.ctrl_mediaPreviewControl.tb_BigTitle1.Text = fsi.DisplayName;
			ctrl_mediaPreviewControl.tb_BigTitle1.TextAlignment = TextAlignment.Center;
			ctrl_mediaPreviewControl.tb_BigTitle2.TextAlignment = TextAlignment.Center;
			ctrl_mediaPreviewControl.tb_SmallTitle1.TextAlignment = TextAlignment.Center;
			ctrl_mediaPreviewControl.tb_SmallTitle2.TextAlignment = TextAlignment.Center;

			this.ctrl_mediaPreviewControl.bd_Image.Visibility = Visibility.Collapsed;
			this.ctrl_mediaPreviewControl.grid_MediaViewArea.Visibility = Visibility.Visible;

			//  Media Track
			if (fsi.FSIType == FSItemType.MediaTrack)
			{
				this.ctrl_mediaPreviewControl.tb_BigTitle2.Visibility = Visibility.Visible;
				this.ctrl_mediaPreviewControl.tb_SmallTitle1.Visibility = Visibility.Collapsed;
				this.ctrl_mediaPreviewControl.tb_SmallTitle2.Visibility = Visibility.Collapsed;

				IEFSIMediaTrack track = fsi as IEFSIMediaTrack;

                if (string.IsNullOrEmpty(track.Artist))
                {
                    this.ctrl_mediaPreviewControl.tb_BigTitle2.Text = "";
                }
                else
                {
                    this.ctrl_mediaPreviewControl.tb_BigTitle2.Text = track.Artist;
                }
			}

			//  Address book person
			else if (fsi.FSIType == FSItemType.AddressBookPerson)
			{
				IEFSIABPerson person = fsi as IEFSIABPerson;

				// Contacts take their title from the contact record rather than the item's
				// DisplayName.
				this.ctrl_mediaPreviewControl.tb_BigTitle1.Text = person.abPerson.DisplayName;

				this.ctrl_mediaPreviewControl.tb_BigTitle2.Visibility = Visibility.Visible;
				this.ctrl_mediaPreviewControl.tb_SmallTitle1.Visibility = Visibility.Collapsed;
				this.ctrl_mediaPreviewControl.tb_SmallTitle2.Visibility = Visibility.Collapsed;

				// Only contacts get left-aligned titles and the image border in place of the media
				// area.
				ctrl_mediaPreviewControl.tb_BigTitle1.TextAlignment = TextAlignment.Left;
				ctrl_mediaPreviewControl.tb_BigTitle2.TextAlignment = TextAlignment.Left;
				ctrl_mediaPreviewControl.bd_Image.Visibility = Visibility.Visible;
				ctrl_mediaPreviewControl.grid_MediaViewArea.Visibility = Visibility.Collapsed;

				IEFSIABPerson abPerson = fsi as IEFSIABPerson;

                // The subtitle falls back from job title to organization to phone number; for
                // example, an empty job title with a non-empty organization shows the
                // organization.
                if (!string.IsNullOrEmpty(abPerson.JobTitle))
                {
                    this.ctrl_mediaPreviewControl.tb_BigTitle2.Text = abPerson.JobTitle;
                }
                else if (!string.IsNullOrEmpty(abPerson.Organization))
                {
                    this.ctrl_mediaPreviewControl.tb_BigTitle2.Text = abPerson.Organization;
                }
                else
                {
                    this.ctrl_mediaPreviewControl.tb_BigTitle2.Text = abPerson.PhoneNumber;
                }
			}

			//  Voicemail Item
			else if (fsi.FSIType == FSItemType.VoicemailItem)
			{
				this.ctrl_mediaPreviewControl.tb_BigTitle2.Visibility = Visibility.Visible;
				this.ctrl_mediaPreviewControl.tb_SmallTitle1.Visibility = Visibility.Collapsed;
				this.ctrl_mediaPreviewControl.tb_SmallTitle2.Visibility = Visibility.Collapsed;

				IEFSIVoicemailItem vmItem = fsi as IEFSIVoicemailItem;

				this.ctrl_mediaPreviewControl.tb_BigTitle2.Text = vmItem.ContactName;
				this.ctrl_mediaPreviewControl.imageElement.Source = vmItem.DisplayImage;
			}

			//  Everything else
			else
			{
				// Any other type shows only the first small title.
				this.ctrl_mediaPreviewControl.tb_BigTitle2.Visibility = Visibility.Collapsed;
				this.ctrl_mediaPreviewControl.tb_SmallTitle1.Visibility = Visibility.Visible;
				this.ctrl_mediaPreviewControl.tb_SmallTitle2.Visibility = Visibility.Collapsed;

				this.ctrl_mediaPreviewControl.tb_SmallTitle1.Text = fsi.FileLengthString;
				this.ctrl_mediaPreviewControl.tb_SmallTitle1.Text = fsi.DateModified.ToString();
			}
		}

		private void SetPreviewToFSI(IEFileSystemItem fsi)
		{
			_currentFSI = fsi;
			if (_currentFSI != null)
			{
				// Stops the previous media before switching, so it does not keep playing under the
				// new item.
				ctrl_mediaPreviewControl.StopPreviewPlayback();

				String statusTitle = "Loading preview";
                // The status appears only for items that have a parent which is not a device
                // backup root; items with no parent get no status.
                bool showStatus = (_currentFSI.ParentNode != null && (_currentFSI.ParentNode.FSIType != FSItemType.DeviceBackupRoot));
				MPStatusManager.MPStatusItem item = null;
                if(showStatus)
                {
				    item = MPStatusManager.CreateIndefiniteItem(statusTitle);
                }

				try
				{
					this.UpdatePreviewLabelsWithFSI();
					ctrl_mediaPreviewControl.PreviewFSI(_currentFSI);
				}
				catch (Exception ex)
				{
					// Failures in the labels or media preview are logged, not rethrown.
					TorriVo.LogViewer.LogException(ex);
				}
				finally
				{
                    // item is null when the status was skipped.
                    if(item != null)
					    MPStatusManager.RemoveItem(item);
				}
			}
		}

		public void PreviewFileSystemItem(IEFileSystemItem fsi)
		{
			// Compares references, so only the very same object is skipped; passing null while an
			// item is shown still clears _currentFSI.
			if (_currentFSI != null && (fsi == _currentFSI))
				return;

			this.SetPreviewToFSI(fsi);
		}

		public void RefreshFileSystemItemPreview(IEFileSystemItem fsi)
		{
			// No equality check, so the same item is loaded again.
			this.SetPreviewToFSI(fsi);
		}

		#region Accessors
		public IEFileSystemItem CurrentFSI
		{
			get
			{
				return _currentFSI;
			}
		}

		public IETabItemControl ParentTabItemControl
		{
			get; set;
		}
		#endregion
	}
}
