/*
 * Downloads release notes as JSON from the web API and shows them. AppVersion and AppChange are
 * the Json.NET shapes of each version and its listed changes. The control starts the download in
 * an IETask from its constructor and publishes the parsed list through AppVersions, whose
 * PropertyChanged notification lets bindings pick it up once it arrives.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Net;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using Humanizer;
using iExplorer.Tasks;
using iExplorer.Utilities;
using Newtonsoft.Json;

namespace iExplorer.ReleaseNotes
{
	public class AppChange
	{
		/// <summary>
		/// Has no JsonProperty attribute, so Json.NET matches it by the property name itself.
		/// </summary>
		public long app_version_id { get; set; }
		[JsonProperty("description")] public string Description { get; set; }
		[JsonProperty("change_type")] public string ChangeType { get; set; }

		public string ChangeTypeStr
		{
			// Turns the raw change type into a title-cased label, for example "bug_fix" becomes
			// "Bug Fix".
			get { return ChangeType.Humanize(LetterCasing.Title); }
		}
	}

	public class AppVersion
	{
		[JsonProperty("legacy_version_description")] public string LegacyVersionDescription { get; set; }
		public bool HasLegacyVersionDescription { get { return !String.IsNullOrEmpty(LegacyVersionDescription); } }
		
		[JsonProperty("published_at")] public DateTime? PublishedAt { get; set; }
		[JsonProperty("code_name")] public string CodeName { get; set; }
		[JsonProperty("version_string")] public Version Version { get; set; }

		[JsonProperty("app_changes")] public List<AppChange> AppChanges { get; set; }
	}

	/// <summary>
	/// Interaction logic for ReleaseNotesControl.xaml
	/// </summary>
	public partial class ReleaseNotesControl : UserControl, INotifyPropertyChanged
	{
		List<AppVersion> _appVersions;

		public List<AppVersion> AppVersions
		{
			get
			{
				return _appVersions;
			}
			set
			{
				// Skips the notification when the same list, or null again, is assigned.
				if (object.Equals(_appVersions, value)) return;
				_appVersions = value;
				OnPropertyChanged("AppVersions");
			}
		}

		public ReleaseNotesControl()
		{
			InitializeComponent();

            LoadAppVersions();
        }

        void LoadAppVersions()
        {
	        new IETask(delegate
	        {
		        var json = "";
		        
		        using (WebClient webClient = new WebClient())
		        {
			        string url = WebApi.Endpoints.ReleaseNotesUrl;
			        // DownloadString blocks, which is why this runs inside the task and not on the
			        // constructor's thread.
			        json = webClient.DownloadString(url);
		        }
		        
		        // The whole list is replaced in one assignment, so bindings see a single change
		        // notification.
		        AppVersions = JsonConvert.DeserializeObject<List<AppVersion>>(json);
		        
	        }, "Fetching release notes").Start();
        }
		
		// INotifyPropertyChanged ///////////////////////////////////
		public event PropertyChangedEventHandler PropertyChanged;
		public virtual void OnPropertyChanged(string propertyName) { if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(propertyName)); }
		
		
	}
}
