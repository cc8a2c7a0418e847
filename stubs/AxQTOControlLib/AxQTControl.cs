// Stand-in for QuickTime's ActiveX control (AxQTOControlLib.AxQTControl); there is no ActiveX under Mono.
// A plain WinForms control: setting URL loads the file as the Movie, AutoPlay starts it, Movie.Stop() stops it;
// the control shows the loaded file's name and whether it plays. It decodes no audio or video.
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace AxQTOControlLib
{
    public partial class AxQTControl : Control, ISupportInitialize
    {
        private string url;
        private bool autoPlay;

        /// <summary>The ActiveX control's saved state; the stand-in keeps none.</summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public AxHost.State OcxState { get; set; }

        /// <summary>The loaded movie, or null when no file is loaded.</summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public QTMovie Movie { get; private set; }

        public string URL
        {
            get { return url; }
            set
            {
                url = value;
                Movie = (value != null && File.Exists(value)) ? new QTMovie(value, this) : null;
                if (Movie != null && autoPlay) Movie.Play();
                Invalidate();
            }
        }

        public bool AutoPlay
        {
            get { return autoPlay; }
            set
            {
                autoPlay = value;
                if (value && Movie != null && !Movie.HasPlayed) Movie.Play();
            }
        }

        public void BeginInit() { }
        public void EndInit() { }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (Movie == null) return;
            string text = (Movie.IsPlaying ? "Playing: " : "Stopped: ") + Path.GetFileName(Movie.URL);
            TextRenderer.DrawText(e.Graphics, text, Font, ClientRectangle, ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
        }
    }

    /// <summary>A movie loaded from a file.</summary>
    public partial class QTMovie
    {
        private readonly Control owner;

        internal QTMovie(string url, Control owner) { URL = url; this.owner = owner; }

        public string URL { get; private set; }
        public bool IsPlaying { get; private set; }
        internal bool HasPlayed { get; private set; }

        public void Play() { IsPlaying = true; HasPlayed = true; owner.Invalidate(); }
        public void Stop() { IsPlaying = false; owner.Invalidate(); }
    }
}
