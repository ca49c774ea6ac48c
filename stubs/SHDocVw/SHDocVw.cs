// Stand-in for the Internet Explorer interop assemblies Interop.SHDocVw (ShellWindows, the open
// browser windows) and Microsoft.mshtml (their documents, frames and windows). Internet Explorer
// is a host program that is not here: these are in-memory windows with only the members 002's
// AssesssmentTrackingSCORM calls. A page's script globals API and API_1484_11 are fields of its
// window, where an LMS (a test) puts an Lms.ScormApi12 or Lms.ScormApi2004 (see Lms.cs). No script
// engine runs here: setTimeout only keeps the script it is given.
using System.Collections;
using System.Collections.Generic;

namespace SHDocVw
{
    /// <summary>The Internet Explorer windows open now, in the order they were opened.</summary>
    public class ShellWindows : IEnumerable
    {
        internal static readonly List<InternetExplorer> Open = new List<InternetExplorer>();

        public IEnumerator GetEnumerator()
        {
            lock (Open) return new List<InternetExplorer>(Open).GetEnumerator();
        }
    }

    /// <summary>One browser window: opened by New, closed by Quit.</summary>
    public class InternetExplorer
    {
        private static int _NextHWND = 0x10010;

        public InternetExplorer()
        {
            lock (ShellWindows.Open) { HWND = _NextHWND += 2; ShellWindows.Open.Add(this); }
        }

        public string FullName => @"C:\Program Files\Internet Explorer\iexplore.exe";
        public int HWND { get; }
        /// <summary>The mshtml.HTMLDocumentClass of the page shown.</summary>
        public object Document { get; private set; }

        public void Navigate(string URL)
        {
            Document = new mshtml.HTMLDocumentClass(URL, null);
        }

        public void Quit()
        {
            lock (ShellWindows.Open) ShellWindows.Open.Remove(this);
        }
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

        public HTMLDocumentClass(string url, HTMLWindow2Class parent)
        {
            this.url = url;
            _Window = new HTMLWindow2Class(this, parent);
        }

        public string url { get; }
        public FramesCollection frames { get; } = new FramesCollection();
        public IHTMLWindow2 parentWindow => _Window;

        /// <summary>Adds a frame showing url to this page and returns its document.</summary>
        public HTMLDocumentClass AddFrame(string url)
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

        public HTMLWindow2Class(IHTMLDocument2 document, HTMLWindow2Class parent)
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
