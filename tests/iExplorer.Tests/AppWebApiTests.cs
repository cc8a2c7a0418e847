using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using iExplorer.WebApi;
using Xunit;

namespace iExplorer.Tests
{
    /// <summary>
    /// The web API client against a licence server on 127.0.0.1 that refuses every key.
    /// </summary>
    public class AppWebApiTests
    {
        sealed class RefusingLicenceServer : IDisposable
        {
            readonly HttpListener _listener = new HttpListener();
            public string BaseUrl { get; }
            public string LastPath, LastBody;

            public RefusingLicenceServer(int status = 200)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                int port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
                BaseUrl = "http://127.0.0.1:" + port + "/";
                _listener.Prefixes.Add(BaseUrl);
                _listener.Start();
                Task.Run(() =>
                {
                    while (_listener.IsListening)
                    {
                        HttpListenerContext ctx;
                        try { ctx = _listener.GetContext(); } catch { return; }
                        LastPath = ctx.Request.Url.AbsolutePath;
                        using (var r = new StreamReader(ctx.Request.InputStream)) LastBody = r.ReadToEnd();
                        ctx.Response.StatusCode = status;
                        var bytes = System.Text.Encoding.UTF8.GetBytes("{\"activation_status\":\"invalid_key\"}");
                        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                        ctx.Response.Close();
                    }
                });
            }

            public void Dispose() => _listener.Close();
        }

        [Fact]
        public async Task KeySentForActivationIsRefused()
        {
            using (var server = new RefusingLicenceServer())
            {
                Properties.Settings.Default.WebApiBaseUrl = server.BaseUrl;

                await Sessions.PostSession("ABCDE-FGHiJ-KLMNO-PQRST-UVWXY");

                Assert.Equal("/api/v1/sessions", server.LastPath);
                Assert.Contains("\"registration_key\":\"ABCDE-FGHiJ-KLMNO-PQRST-UVWXY\"", server.LastBody);
                Assert.False(Sessions.RegistrationKeyValidated);
                Assert.Equal("invalid_key", Sessions.SessionData.activation_status);
            }
        }

        [Fact]
        public async Task ServerErrorFailsAKeyButNotTheStartSession()
        {
            using (var server = new RefusingLicenceServer(500))
            {
                Properties.Settings.Default.WebApiBaseUrl = server.BaseUrl;

                await Sessions.PostSession(null);
                await Assert.ThrowsAsync<WebException>(() => Sessions.PostSession("ABCDE-FGHiJ-KLMNO-PQRST-UVWXY"));

                Assert.False(Sessions.RegistrationKeyValidated);
            }
        }
    }
}
