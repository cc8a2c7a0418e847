/*
 * Results page of the post-transfer window. It holds two parallel stack panels, one for counts and
 * one for item names, filled row by row so the nth label in each matches. One button moves the
 * parent window to its review screen and the other closes it.
 */
using System.Windows;
using System.Windows.Controls;


using iExplorer.Utilities;

namespace iExplorer.Main_Window.Special_Views.Media.Post_Auto_Transfer
{
  public partial class IEPostAutoTransferResultsPage : UserControl
  {
    /// <summary>
    /// Set only by the constructor that takes the parent window.
    /// </summary>
    public IEPostiTunesRecoverWindow _parentWindow;
    
    public IEPostAutoTransferResultsPage()
    {
      InitializeComponent();
    }

    public IEPostAutoTransferResultsPage(IEPostiTunesRecoverWindow ctrlParent)
    {
      _parentWindow = ctrlParent;
      
      InitializeComponent();

      // Starts both panels empty, before any results are added.
      stackPanel_Name.Children.Clear();
      stackPanel_Count.Children.Clear();
    }

    /// <summary>
    /// One row for each kind of item the transfer imported (kinds with none are left out);
    /// calling it again replaces the rows.
    /// </summary>
    public void UpdateDisplayResults(iTunesRecoverResults results)
    {
      stackPanel_Count.Children.Clear();
      stackPanel_Name.Children.Clear();

      AddResultData((int)results.transferredSongs, "Song");
      AddResultData((int)results.transferredMovies, "Movie");
      AddResultData((int)results.transferredTvShows, "TV Show");
      AddResultData((int)results.transferredPodcasts, "Podcast");
      AddResultData((int)results.transferredRingtones, "Ringtone");
      AddResultData((int)results.transferredVoiceMemos, "Voice Memo");
      AddResultData((int)results.transferredMusicVideos, "Music Video");
      AddResultData((int)results.transferrediTunesU, "iTunes U");
    }

    /// <summary>
    /// Adds a count label and a name label together, keeping the two panels aligned. A count of
    /// zero adds nothing.
    /// </summary>
    public void AddResultData(int itemCount, string itemName)
    {
      if( itemCount == 0 )
      {
        return;
      }      

      Label lblCount = new Label();
      lblCount.FontSize = 14;
      lblCount.Content = itemCount.ToString();
      stackPanel_Count.Children.Add(lblCount);

      Label lblItemName = new Label();
      lblItemName.FontSize = 14;
      // A count of 1 gives "Song"; a count of 3 gives "Songs". Any count other than 1, including
      // negatives, gets the s.
      var pluralizeSuffix = itemCount == 1 ? "" : "s";
      lblItemName.Content = itemName + pluralizeSuffix;
      stackPanel_Name.Children.Add(lblItemName);
    }

    private void btn_RateAndReview_Click(object sender, RoutedEventArgs e)
    {
      _parentWindow.ShowReviewScreen();
    }

    private void btn_FinishWithoutReviewing_Click(object sender, RoutedEventArgs e)
    {
      _parentWindow.Close();
    }
  }
}
