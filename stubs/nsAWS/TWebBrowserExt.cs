// STAND-IN for the nsAWS.nsWebBrowser wrapper of the IE browser control, a renderer that is not
// rebuilt here. Plain: it shows the text of the page it is given, raises OnNavigateComplete and
// OnTitleChange after each load, and hands the members the HTML dialogs call.
using System;
using System.Drawing;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace nsAWS.nsWebBrowser
{
    public delegate void TDWebBrowserExt_OnTitleChange(object sender, string ATitleText, Icon ATitleIcon);
    public delegate void TDWebBrowserExt_OnNavigateComplete(object sender);
    public delegate void TDWebBrowserExt_OnBeforeNavigateHandler(object sender, TDWebBrowserExt_OnBeforeNavigateEventArg e);
    public delegate void TDWebBrowserExt_OnNewWindowHandler(object sender, TDWebBrowserExt_OnNewWindowEventArg e);

    /// <summary>One field of a posted HTML form; a file field's Value is the file's path.</summary>
    public class TFormFieldInfo
    {
        public string Name { get; set; }
        public string Value { get; set; }
        public bool IsFile { get; set; }
    }

    public class TDWebBrowserExt_OnBeforeNavigateEventArg : EventArgs
    {
        public bool Cancel { get; set; }
        public UriBuilder Url { get; set; }
        public string AnchorName { get; set; } = "";
        public string TargetFrameName { get; set; } = "";
        public string PostData { get; set; }
        public Encoding PostDataEncoding { get; set; }
        public bool IsMultiPartFormData { get; set; }
        public TFormFieldInfo[] FormFields { get; set; } = new TFormFieldInfo[0];

        public TFormFieldInfo[] ReadFormFields() => FormFields;
    }

    public class TDWebBrowserExt_OnNewWindowEventArg : EventArgs
    {
        public bool Cancel { get; set; }
        public object PPDisp { get; set; }
    }

    public class TWebBrowserExt : Control
    {
        private readonly TextBox _view = new TextBox { Multiline = true, ReadOnly = true, Dock = DockStyle.Fill, ScrollBars = ScrollBars.Vertical };

        public TWebBrowserExt()
        {
            Controls.Add(_view);
        }

        public bool BlockContextMenu { get; set; }
        public bool BlockNewWindow { get; set; }
        public bool RegisterAsTopLevelBrowser { get; set; }

        /// <summary>The object a new window is opened in: this control.</summary>
        public object WebBrowserApplication => this;

        public event TDWebBrowserExt_OnTitleChange OnTitleChange;
        public event TDWebBrowserExt_OnNavigateComplete OnNavigateComplete;
        public event TDWebBrowserExt_OnBeforeNavigateHandler OnBeforeNavigate;
        public event TDWebBrowserExt_OnNewWindowHandler OnNewWindow;

        /// <summary>Asks OnBeforeNavigate first; a navigation it does not cancel shows the URL.</summary>
        public void NavigateToURL(string AUrl)
        {
            var e = new TDWebBrowserExt_OnBeforeNavigateEventArg { Url = new UriBuilder(AUrl) };
            OnBeforeNavigate?.Invoke(this, e);
            if (!e.Cancel) ShowPage(AUrl, AUrl);
        }

        public void NavigateToStream(Stream AStream)
        {
            AStream.Seek(0, SeekOrigin.Begin);
            string html = new StreamReader(AStream).ReadToEnd();
            Match title = Regex.Match(html, "<title>(.*?)</title>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            ShowPage(title.Success ? title.Groups[1].Value : "", Regex.Replace(html, "<[^>]+>", " "));
        }

        private void ShowPage(string ATitle, string AText)
        {
            _view.Text = AText;
            OnTitleChange?.Invoke(this, ATitle, null);
            OnNavigateComplete?.Invoke(this);
        }

        /// <summary>Loads happen at once here, so there is nothing to wait for.</summary>
        public void WaitForReady() { }

        public void GotoAnchor(string AAnchorName)
        {
            int at = _view.Text.IndexOf(AAnchorName, StringComparison.Ordinal);
            if (at >= 0) _view.Select(at, 0);
        }
    }
}

namespace nsAWS.nsText.nsStringList
{
    /// <summary>STAND-IN for the nsAWS string list: a list of "name=value" strings.</summary>
    public class TStringList
    {
        private readonly string[] _items;

        public TStringList(string[] AItems)
        {
            _items = AItems ?? new string[0];
        }

        public int Count => _items.Length;

        public string Item(int AIndex) => _items[AIndex];

        /// <summary>The text before the first '=', or the whole entry when it has none.</summary>
        public string NameOfIndex(int AIndex)
        {
            int at = _items[AIndex].IndexOf('=');
            return at < 0 ? _items[AIndex] : _items[AIndex].Substring(0, at);
        }

        /// <summary>The text after the first '=', or empty when there is none.</summary>
        public string ValueOfIndex(int AIndex)
        {
            int at = _items[AIndex].IndexOf('=');
            return at < 0 ? "" : _items[AIndex].Substring(at + 1);
        }
    }
}
