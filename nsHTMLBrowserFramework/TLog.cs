/*
 * Writes three kinds of files in a folder under the common program files directory, named by
 * framework name and version: a log of timestamped entries, an optional trace of sent and received
 * messages, and a copy of the last web page. Every write opens and closes its own file, and all
 * I/O errors are swallowed, so none of the write methods throws to its caller.
 */
using System;
using System.IO;

namespace nsHTMLBrowserFramework
{
    internal class TLog
    {
        /// <summary>
        /// Set from the configuration by THTMLBrowser; while false, WriteCommMessage writes
        /// nothing.
        /// </summary>
        public bool   CommunicationLogging;
        /// <summary>
        /// The initializers hold bare file names; the constructor prefixes each with the folder
        /// path, giving for example "&lt;common
        /// files&gt;\&lt;name&gt;\&lt;version&gt;\HTMLBrowserFramework.log".
        /// </summary>
        public string LogFile            = "HTMLBrowserFramework.log";
        public string CommunicationFile  = "HTMLBrowserFramework.comm";
        public string LastWebPageFile    = "HTMLBrowserFramework.lwp";

        public TLog()
        {
            String logDir = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonProgramFiles);
            LogFile = logDir + "\\" + THTMLBrowserUIInfo.FrameworkName + "\\" + THTMLBrowserUIInfo.FrameworkVersion + "\\" + LogFile;
            CommunicationFile = logDir + "\\" + THTMLBrowserUIInfo.FrameworkName + "\\" + THTMLBrowserUIInfo.FrameworkVersion + "\\" + CommunicationFile;
            LastWebPageFile = logDir + "\\" + THTMLBrowserUIInfo.FrameworkName + "\\" + THTMLBrowserUIInfo.FrameworkVersion + "\\" + LastWebPageFile;
        }

        /// <summary>
        /// Appends one block framed by dashed lines per call. Null entries in AMessages are skipped
        /// and do not advance the numbering, so {"a", null, "b"} produces blocks 1 and 2.
        /// </summary>
        public void WriteCommMessage(bool ASendComm, string AId, string[] AMessages)
        {
            if (CommunicationLogging == false) {
                return;
            }
            try {
                StreamWriter wr = File.AppendText(CommunicationFile);
                try {
                    wr.WriteLine("--------------------------------------------------------------------------------");
                    wr.WriteLine("Datum/Zeit:  " + System.DateTime.Now.ToShortDateString() + " - " + System.DateTime.Now.ToShortTimeString());
                    // ASendComm picks the sender header; false marks the block as received.
                    if (ASendComm) {
                        wr.WriteLine("Sender: ");
                    } else {
                        wr.WriteLine("Empfänger: ");
                    }
                    wr.WriteLine(AId);
                    if (AMessages != null) {
                        int ii = 1;
                        foreach (string sMessage in AMessages) {
                            if (sMessage != null) {
                                wr.WriteLine("");
                                wr.WriteLine("Message-Block [" + ii.ToString() + "]: ");
                                wr.WriteLine(sMessage);
                                ii++;
                            }
                        }
                    }
                    wr.WriteLine("--------------------------------------------------------------------------------");
                    wr.WriteLine("");
                    wr.WriteLine("");
                    
                }
                finally {
                    wr.Close();
                }
            } catch  (System.Exception) {}        
        }

        /// <summary>
        /// Replaces the file with the stream's contents; MemoryStream.WriteTo writes the whole
        /// buffer whatever the stream's current position.
        /// </summary>
        public void WriteLastWebPage(MemoryStream AStream)
        {
            try {
                FileStream fsStream = File.Create(LastWebPageFile);
                try {
                    AStream.WriteTo(fsStream);
                }
                finally {
                    fsStream.Close();
                }
            } catch  (System.Exception) {}        
        }

        /// <summary>
        /// Any state other than info or warning, including uilFailure, is written with the FAILURE
        /// prefix. Timestamps carry only date and short time, so entries within the same minute
        /// share one.
        /// </summary>
        public void WriteEntry(string AMessage, TLogState ALogState)
        {
            try {
                StreamWriter sw = File.AppendText(LogFile);
                try {
                    switch (ALogState) {
                        case TLogState.uilInfo:
                            sw.WriteLine("INFORMATION - " + System.DateTime.Now.ToShortDateString() + " - " + System.DateTime.Now.ToShortTimeString() +
                                         " : " + AMessage);
                            break;
                        case TLogState.uilWarning:
                            sw.WriteLine("WARNING     - " + System.DateTime.Now.ToShortDateString() + " - " + System.DateTime.Now.ToShortTimeString() +
                                         " : " + AMessage);
                            break;
                        default:
                            sw.WriteLine("FAILURE     - " + System.DateTime.Now.ToShortDateString() + " - " + System.DateTime.Now.ToShortTimeString() +
                                         " : " + AMessage);
                            break;
                    }
                    sw.Flush();
                }
                finally {
                    sw.Close();
                }
            } catch  (System.Exception) {}        
        }
    }
}
