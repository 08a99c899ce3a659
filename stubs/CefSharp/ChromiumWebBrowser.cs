// STAND-IN for the Chromium browser control (CefSharp.WinForms), which is a renderer and is not
// rebuilt here. Plain but usable: it fetches a page over HTTP, shows the page's text and its links,
// loads a link that is clicked, raises FrameLoadEnd after each load, and asks
// MenuHandler before it shows a context menu on a right click (no handler: a default menu).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Net;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace CefSharp
{
    /// <summary>The items of a context menu, which a handler may change before it shows.</summary>
    public interface IMenuModel
    {
        int Count { get; }
        void Clear();
        void AddItem(string label);
    }

    /// <summary>Asked before a context menu shows; a handler that leaves the model empty shows none.</summary>
    public interface IContextMenuHandler
    {
        void OnBeforeContextMenu(WinForms.ChromiumWebBrowser browser, IMenuModel model);
    }

    public interface IFrame
    {
        bool IsMain { get; }
        string Url { get; }
    }

    public class FrameLoadEndEventArgs : EventArgs
    {
        public FrameLoadEndEventArgs(IFrame frame) { Frame = frame; }
        public IFrame Frame { get; }
        public string Url => Frame.Url;
    }

    public static class Cef
    {
        /// <summary>The stand-in holds no engine, so there is nothing to shut down.</summary>
        public static void Shutdown() { }
    }
}

namespace CefSharp.WinForms
{
    public class ChromiumWebBrowser : Control
    {
        private class MainFrame : IFrame
        {
            public bool IsMain => true;
            public string Url { get; set; }
        }

        private class MenuModel : IMenuModel
        {
            public readonly List<string> Items = new List<string>();
            public int Count => Items.Count;
            public void Clear() => Items.Clear();
            public void AddItem(string label) => Items.Add(label);
        }

        private readonly LinkLabel _page = new LinkLabel { Dock = DockStyle.Fill, AutoSize = false };
        private string _pending;

        public event EventHandler<FrameLoadEndEventArgs> FrameLoadEnd;

        public ChromiumWebBrowser(string address)
        {
            Controls.Add(_page);
            _page.LinkClicked += (s, e) => Load((string)e.Link.LinkData);
            _page.MouseUp += (s, e) => { if (e.Button == MouseButtons.Right) ShowContextMenu(e.Location); };
            Load(address);
        }

        public string Address { get; private set; }

        public IContextMenuHandler MenuHandler { get; set; }

        /// <summary>Starts loading the URL; the page is fetched once the control has a window.</summary>
        public void Load(string url)
        {
            Address = url;
            _pending = url;
            if (IsHandleCreated) BeginInvoke(new Action(LoadPending));
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            if (_pending != null) BeginInvoke(new Action(LoadPending));
        }

        private void LoadPending()
        {
            string url = _pending;
            if (url == null) return;
            _pending = null;
            string html = "";
            if (url != "about:blank")
            {
                try
                {
                    using (var client = new WebClient { Encoding = System.Text.Encoding.UTF8 }) html = client.DownloadString(url);
                }
                catch (WebException ex)
                {
                    html = ex.Message;
                }
            }
            Show(new Uri(url), html);
            FrameLoadEnd?.Invoke(this, new FrameLoadEndEventArgs(new MainFrame { Url = url }));
        }

        /// <summary>Shows the page's text, each link as a clickable piece of it.</summary>
        private void Show(Uri baseUri, string html)
        {
            string body = Regex.Replace(html, @"<(script|style|head)[\s\S]*?</\1>", "", RegexOptions.IgnoreCase);
            var text = new System.Text.StringBuilder();
            var links = new List<LinkLabel.Link>();
            foreach (Match m in Regex.Matches(body, @"<a\s[^>]*href\s*=\s*[""']([^""']*)[""'][^>]*>([\s\S]*?)</a>|<(br|p|div|li|h\d|tr)\b[^>]*>|<[^>]+>|[^<]+", RegexOptions.IgnoreCase))
            {
                if (m.Groups[1].Success)
                {
                    string label = WebUtility.HtmlDecode(Regex.Replace(m.Groups[2].Value, "<[^>]+>", "")).Trim();
                    links.Add(new LinkLabel.Link(text.Length, label.Length, new Uri(baseUri, WebUtility.HtmlDecode(m.Groups[1].Value)).ToString()));
                    text.Append(label);
                }
                else if (m.Groups[3].Success && text.Length > 0) text.Append('\n');
                else if (!m.Value.StartsWith("<")) text.Append(Regex.Replace(WebUtility.HtmlDecode(m.Value), @"\s+", " "));
            }
            _page.Links.Clear();
            _page.Text = text.ToString().TrimEnd();
            foreach (var link in links) _page.Links.Add(link);
        }

        private void ShowContextMenu(Point location)
        {
            var model = new MenuModel();
            model.AddItem("Reload");
            MenuHandler?.OnBeforeContextMenu(this, model);
            _page.ContextMenuStrip = null;
            if (model.Count == 0) return;
            var menu = new ContextMenuStrip();
            foreach (string item in model.Items) menu.Items.Add(item, null, (s, e) => Load(Address));
            _page.ContextMenuStrip = menu;
            menu.Show(_page, location);
        }
    }
}
