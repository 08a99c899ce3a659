/*
 * Builds an Info XML fragment describing the framework build and the client. Framework values come
 * from THTMLBrowserUIInfo and the FrameworkConfigVersion property, the client values are set by
 * the caller through the properties, and the process name is captured once at construction.
 */
namespace nsHTMLBrowserFramework
{
    using System;
    using System.Web;
    using System.Text;
    using System.Diagnostics;
    using nsXMLServer.nsClientFramework;

    internal class THtmlBrowserFrameworkInfo
    {
        /// <summary>
        /// Name of the running process, read once when the object is created.
        /// </summary>
        private string _sClientApplicationName;

        /// <summary>
        /// The Has helpers treat a client value as present only when it is neither null nor empty.
        /// </summary>
        private bool HasClientIP()
        {
            return !String.IsNullOrEmpty(ClientIP);
        }

        private bool HasClientName()
        {
            return !String.IsNullOrEmpty(ClientName);
        }

        private bool HasClientUserName()
        {
            return !String.IsNullOrEmpty(ClientUserName);
        }

        internal THtmlBrowserFrameworkInfo()
        {
            _sClientApplicationName = Process.GetCurrentProcess().ProcessName;
        }

        internal string FrameworkConfigVersion
        {
            get;
            set;
        }

        internal string ClientIP
        {
            get;
            set;
        }

        internal string ClientName
        {
            get;
            set;
        }

        internal string ClientUserName
        {
            get;
            set;
        }

        /// <summary>
        /// Pieces are appended without line breaks, so the fragment is a single line with tab and
        /// space runs between elements. The three client elements and the application name are
        /// written only when non-empty and are HTML-encoded, so "A&amp;B" becomes "A&amp;amp;B";
        /// the framework values are inserted as they are.
        /// </summary>
        internal string ToXml()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("\t\t\t    <Info>");
            sb.Append("\t\t\t        <FrameworkName>" + THTMLBrowserUIInfo.FrameworkName + "</FrameworkName>");
            sb.Append("\t\t\t        <FrameworkVersion>" + THTMLBrowserUIInfo.FrameworkVersion + "</FrameworkVersion>");
            sb.Append("\t\t\t        <FrameworkServicePack>" + THTMLBrowserUIInfo.FrameworkServicePack + "</FrameworkServicePack>");
            sb.Append("\t\t\t        <FrameworkConfigVersion>" + FrameworkConfigVersion + "</FrameworkConfigVersion>");
            sb.Append("\t\t\t        <FrameworkDotNetVersion>" + THTMLBrowserUIInfo.RequiredDotNetRuntimeVersion + "</FrameworkDotNetVersion>");
            sb.Append("\t\t\t        <FrameworkDotNetServicePack>" + THTMLBrowserUIInfo.RequiredDotNetRuntimeServicePack + "</FrameworkDotNetServicePack>");
            if (HasClientIP()) {
                sb.Append("\t\t\t        <ClientIP>" + HttpUtility.HtmlEncode(ClientIP) + "</ClientIP>");
            }
            if (HasClientName()) {
                sb.Append("\t\t\t        <ClientName>" + HttpUtility.HtmlEncode(ClientName) + "</ClientName>");
            }
            if (HasClientUserName()) {
                sb.Append("\t\t\t        <ClientUserName>" + HttpUtility.HtmlEncode(ClientUserName) + "</ClientUserName>");
            }
            if (!String.IsNullOrEmpty(_sClientApplicationName)) {
                sb.Append("\t\t\t        <ClientApplicationName>" + HttpUtility.HtmlEncode(_sClientApplicationName) + "</ClientApplicationName>");
            }
            sb.Append("\t\t\t    </Info>");
            return sb.ToString();
        }
    }
}
