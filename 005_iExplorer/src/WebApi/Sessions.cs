using System;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace iExplorer.WebApi
{
	/// <summary>
	/// What the server answers to a session: the state of the registration key sent with it.
	/// </summary>
	public class SessionData
	{
		/// <summary>
		/// "activated" when the server accepts the key; otherwise the reason, e.g.
		/// "invalid_key" or "too_many_activations" (shown humanized by the register dialog).
		/// </summary>
		public string activation_status { get; set; }
		public string registration_key { get; set; }
		public string latest_version { get; set; }
	}

	/// <summary>
	/// Tells the vendor's web API that the app started, and asks it to activate a registration
	/// key (the register dialog sends the key it has checked itself). The server is at
	/// <see cref="Endpoints.BaseUrl"/>.
	/// </summary>
	public static class Sessions
	{
		public const string ACTIVATED = "activated";

		/// <summary>
		/// The answer to the last session posted; empty until one has been answered.
		/// </summary>
		public static SessionData SessionData { get; private set; } = new SessionData();

		/// <summary>
		/// True when the last session posted with a key was answered "activated".
		/// </summary>
		public static bool RegistrationKeyValidated { get; private set; }

		/// <summary>
		/// Posts a session with the key given (null: the app's start, no key) and keeps the
		/// answer. Without a key, a failure is only logged; with one, it reaches the caller.
		/// </summary>
		public static Task PostSession(string registrationKey)
		{
			return Task.Run(() =>
			{
				try
				{
					var answer = Post(Endpoints.SessionsUrl, new
					{
						app = "iexplorer",
						os = "pc",
						app_version = typeof(Sessions).Assembly.GetName().Version.ToString(),
						machine_name = Environment.MachineName,
						registration_key = registrationKey
					});
					var data = JsonConvert.DeserializeObject<SessionData>(answer) ?? new SessionData();
					SessionData = data;
					if (registrationKey != null)
						RegistrationKeyValidated = data.activation_status == ACTIVATED;
				}
				catch (Exception ex)
				{
					if (registrationKey != null)
					{
						RegistrationKeyValidated = false;
						throw;
					}
					Utilities.BugTracker.CaptureException(ex, SharpRaven.Data.ErrorLevel.Warning);
				}
			});
		}

		static string Post(string url, object body)
		{
			using (var client = new WebClient())
			{
				client.Encoding = Encoding.UTF8;
				client.Headers[HttpRequestHeader.ContentType] = "application/json";
				client.Headers[HttpRequestHeader.Accept] = "application/json";
				return client.UploadString(url, "POST", JsonConvert.SerializeObject(body));
			}
		}
	}

	/// <summary>
	/// Where the web API is: the setting WebApiBaseUrl.
	/// </summary>
	public static class Endpoints
	{
		public static string BaseUrl
		{
			get
			{
				var url = Properties.Settings.Default.WebApiBaseUrl;
				return url.EndsWith("/") ? url : url + "/";
			}
		}

		public static string SessionsUrl => BaseUrl + "api/v1/sessions";

		public static string ReleaseNotesUrl => BaseUrl + "iexplorer/release-notes.json?os=pc";
	}
}
