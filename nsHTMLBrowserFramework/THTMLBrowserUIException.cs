/*
 * Exception type for the HTML browser UI, passing a message and optional inner exception to
 * Exception.
 */
using System;

namespace nsHTMLBrowserFramework
{
    public class THTMLBrowserUIException : Exception
    {
        public THTMLBrowserUIException(String AMessage, Exception AInnerException)
            : base(AMessage, AInnerException)
        {
        }

        public THTMLBrowserUIException(String AMessage)
            : base(AMessage)
        {
        }
    }
}
