/*
 * Reads a server response entry's data stream back as text.
 */
using System;
using System.IO;
using System.Text;

namespace nsHTMLBrowserFramework
{
   internal class TCommunicationHelper
   {
      public const String REQUEST_DATA_NAME  = "RequestData";
      public const String RESPONSE_DATA_NAME = "ResponseData";

      /// <summary>
      /// Rewinds the stream so earlier reads do not cut the text short. It decodes with
      /// ContentEncoding when given, otherwise with the system default. A null entry, an empty
      /// stream or any failure, such as an unknown encoding name, returns an empty string.
      /// </summary>
      public static String ReadResponseEntry(nsXMLServer.nsClientFramework.TXSResponseEntry AResponse)
      {
         if (AResponse == null)
         {
            return String.Empty;
         }
         if (AResponse.EntryData.Length <= 0)
         {
            return String.Empty;
         }
         try
         {
            AResponse.EntryData.Seek(0, SeekOrigin.Begin);
            Encoding eEncoding = System.Text.Encoding.Default;
            if (AResponse.ContentEncoding != null)
            {
               eEncoding = Encoding.GetEncoding(AResponse.ContentEncoding);
            }
          
            StreamReader srReader = new StreamReader(AResponse.EntryData, eEncoding);
            return srReader.ReadToEnd();
         }  
         catch (Exception)
         {
            return String.Empty;
         }
      }
   }
}
