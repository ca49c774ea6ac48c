// Stand-in for the Internet Explorer interop assemblies Interop.SHDocVw (ShellWindows, the open
// browser windows) and Microsoft.mshtml (their documents, frames and windows). Internet Explorer
// is a host program that is not here: the windows are those of the learner's browser that the LMS
// stand-in stubs/AiccLms holds, read from it when the environment variable SCORM_LMS names its
// address (http://127.0.0.1:PORT/), with only the members 002's AssessmentTrackingSCORM calls.
// With nothing named, no window is open. A page's script globals API and API_1484_11 are fields of
// its window, holding an Lms.ScormApi that forwards each call to the LMS (see Lms.cs). No script
// engine runs here: setTimeout only keeps the script it is given.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Net;

namespace SHDocVw
{
    /// <summary>The Internet Explorer windows open now, as the LMS stand-in lists them.</summary>
    public class ShellWindows : IEnumerable
    {
        public IEnumerator GetEnumerator()
        {
            var open = new List<InternetExplorer>();
            var lms = Environment.GetEnvironmentVariable("SCORM_LMS");
            if (string.IsNullOrEmpty(lms)) return open.GetEnumerator();
            string list;
            using (var c = new WebClient { Proxy = null }) list = c.DownloadString(new Uri(new Uri(lms), "scorm/windows"));
            // One window a line: id, url, parent frame's id, opener's id, API object's name, session.
            var windows = new Dictionary<string, mshtml.HTMLWindow2Class>();
            var lines = new List<string[]>();
            foreach (var l in list.Split('\n'))
            {
                var f = l.Split('\t');
                if (f.Length < 6) continue;
                mshtml.HTMLDocumentClass d;
                if (f[2] == "")
                {
                    var ie = new InternetExplorer(int.Parse(f[0]), new mshtml.HTMLDocumentClass(f[1], null));
                    open.Add(ie);
                    d = (mshtml.HTMLDocumentClass)ie.Document;
                }
                else d = ((mshtml.HTMLDocumentClass)windows[f[2]].document).AddFrame(f[1]);
                var w = windows[f[0]] = (mshtml.HTMLWindow2Class)d.parentWindow;
                if (f[4] == "API") w.API = new Lms.ScormApi(lms, f[5]);
                if (f[4] == "API_1484_11") w.API_1484_11 = new Lms.ScormApi(lms, f[5]);
                lines.Add(f);
            }
            foreach (var f in lines)
                if (f[3] != "") windows[f[0]].opener = windows[f[3]];
            return open.GetEnumerator();
        }
    }

    /// <summary>One browser window.</summary>
    public class InternetExplorer
    {
        internal InternetExplorer(int hwnd, object document)
        {
            HWND = hwnd;
            Document = document;
        }

        public string FullName => @"C:\Program Files\Internet Explorer\iexplore.exe";
        public int HWND { get; }
        /// <summary>The mshtml.HTMLDocumentClass of the page shown.</summary>
        public object Document { get; }
    }
}

namespace mshtml
{
    public interface IHTMLDocument2
    {
        string url { get; }
        FramesCollection frames { get; }
        IHTMLWindow2 parentWindow { get; }
    }

    public interface IHTMLDocument3
    {
        IHTMLElement getElementById(string v);
    }

    public interface IHTMLElement
    {
        string innerHTML { get; set; }
    }

    public interface IHTMLWindow2
    {
        IHTMLDocument2 document { get; }
        /// <summary>The frame's parent window; a top window is its own parent.</summary>
        IHTMLWindow2 parent { get; }
        object opener { get; set; }
        bool closed { get; }
        int setTimeout(string expression, int msec);
    }

    public class FramesCollection
    {
        internal readonly List<HTMLWindow2Class> Windows = new List<HTMLWindow2Class>();
        public int length => Windows.Count;
        public object item(object pvarIndex) => Windows[(int)pvarIndex];
    }

    public class HTMLDocumentClass : IHTMLDocument2, IHTMLDocument3
    {
        private readonly Dictionary<string, HTMLElement> _Elements = new Dictionary<string, HTMLElement>();
        private readonly HTMLWindow2Class _Window;

        internal HTMLDocumentClass(string url, HTMLWindow2Class parent)
        {
            this.url = url;
            _Window = new HTMLWindow2Class(this, parent);
        }

        public string url { get; }
        public FramesCollection frames { get; } = new FramesCollection();
        public IHTMLWindow2 parentWindow => _Window;

        /// <summary>Adds a frame showing url to this page and returns its document.</summary>
        internal HTMLDocumentClass AddFrame(string url)
        {
            var d = new HTMLDocumentClass(url, _Window);
            frames.Windows.Add(d._Window);
            return d;
        }

        /// <summary>The page's element of that id; the launch page holds the ones its script writes to.</summary>
        public IHTMLElement getElementById(string v)
        {
            lock (_Elements)
            {
                if (!_Elements.ContainsKey(v)) _Elements.Add(v, new HTMLElement());
                return _Elements[v];
            }
        }
    }

    public class HTMLElement : IHTMLElement
    {
        public string innerHTML { get; set; } = "";
    }

    public class HTMLWindow2Class : IHTMLWindow2
    {
        /// <summary>The page's SCORM 1.2 API (script global "API").</summary>
        public object API;
        /// <summary>The page's SCORM 2004 API (script global "API_1484_11").</summary>
        public object API_1484_11;
        /// <summary>The scripts handed to setTimeout, in order.</summary>
        public readonly List<string> Timeouts = new List<string>();
        private readonly HTMLWindow2Class _Parent;

        internal HTMLWindow2Class(IHTMLDocument2 document, HTMLWindow2Class parent)
        {
            this.document = document;
            _Parent = parent;
        }

        public IHTMLDocument2 document { get; }
        public IHTMLWindow2 parent => _Parent ?? this;
        public object opener { get; set; }
        public bool closed => false;

        public int setTimeout(string expression, int msec)
        {
            lock (Timeouts) { Timeouts.Add(expression); return Timeouts.Count; }
        }
    }
}
