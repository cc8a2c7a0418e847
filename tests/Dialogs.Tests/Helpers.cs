using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using Xunit;

namespace Dialogs.Tests
{
    // The dialogs share process-wide state (settings, the shared crash dialog, message loops): one test at a time.
    [CollectionDefinition("dialogs", DisableParallelization = true)]
    public class DialogsCollection { }

    /// <summary>A small HTTP server on 127.0.0.1: serves the files it is given, records what is posted to it.</summary>
    public sealed class LocalServer : IDisposable
    {
        readonly HttpListener listener = new HttpListener();
        readonly Dictionary<string, byte[]> files = new Dictionary<string, byte[]>();
        public readonly List<string> Posts = new List<string>();
        public string PostContentType;
        public int PostStatus = 200;
        public readonly string Url;

        public LocalServer()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Url = "http://127.0.0.1:" + port + "/";
            listener.Prefixes.Add(Url);
            listener.Start();
            listener.BeginGetContext(OnRequest, null);
        }

        public string Serve(string name, byte[] content) { files[name] = content; return Url + name; }
        public string Serve(string name, string content) { return Serve(name, Encoding.UTF8.GetBytes(content)); }

        void OnRequest(IAsyncResult ar)
        {
            HttpListenerContext context;
            try { context = listener.EndGetContext(ar); listener.BeginGetContext(OnRequest, null); }
            catch (Exception) { return; }
            var request = context.Request;
            var response = context.Response;
            byte[] body;
            if (request.HttpMethod == "POST")
            {
                using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
                    lock (Posts) { Posts.Add(reader.ReadToEnd()); PostContentType = request.ContentType; }
                response.StatusCode = PostStatus;
                body = Encoding.UTF8.GetBytes("ok");
            }
            else if (!files.TryGetValue(request.Url.AbsolutePath.TrimStart('/'), out body))
            {
                response.StatusCode = 404;
                body = new byte[0];
            }
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
            response.Close();
        }

        public void Dispose() { listener.Close(); }
    }

    static class Modal
    {
        /// <summary>
        /// Runs the action on this thread; each form that shows up meanwhile is handed once to the handler, and
        /// each message box is closed: returns the texts of the message boxes.
        /// </summary>
        public static List<string> Run(Action action, Action<Form> handler = null)
        {
            var texts = new List<string>();
            var seen = new HashSet<Form>();
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                {
                    if (!form.Visible || !seen.Add(form))
                        continue;
                    if (form.GetType().Name == "MessageBoxForm")
                    {
                        // Mono's message box paints its text, kept in this field.
                        var field = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                        texts.Add(field != null ? (string)field.GetValue(form) : form.Text);
                        form.Close();
                    }
                    else
                        handler?.Invoke(form);
                }
            };
            timer.Start();
            try { action(); }
            finally { timer.Stop(); timer.Dispose(); }
            return texts;
        }

        /// <summary>Clicks the button once the form is shown.</summary>
        public static void ClickWhenShown(Form form, Button button)
        {
            form.Shown += (s, e) => form.BeginInvoke(new Action(button.PerformClick));
        }
    }
}
