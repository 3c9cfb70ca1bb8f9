// Replacement for the IMAP server component library, written for this project: the full text of
// one message (RFC 5322), kept as lines that end with CRLF.
using System;
using System.IO;
using System.Text;

namespace CleverComponents.InetSuite
{
    public class MailMessageSource
    {
        private string strText = "";
        /// <summary>Fetches the text on first use (SEARCH reads a message only when its criteria need it).</summary>
        private Action<MailMessageSource> actLoader;

        public MailMessageSource()
        {
        }

        internal MailMessageSource(Action<MailMessageSource> loader)
        {
            actLoader = loader;
        }

        private void EnsureLoaded()
        {
            Action<MailMessageSource> actLoad = actLoader;
            actLoader = null;
            actLoad?.Invoke(this);
        }

        /// <summary>Reads the message as UTF-8 text from the stream's current position.</summary>
        public void LoadFromStream(Stream stream)
        {
            actLoader = null;
            using (StreamReader objReader = new StreamReader(stream, Encoding.UTF8, true, 4096, true))
            {
                StringBuilder sbdText = new StringBuilder();
                string strLine;
                while ((strLine = objReader.ReadLine()) != null)
                {
                    sbdText.Append(strLine).Append("\r\n");
                }
                strText = sbdText.ToString();
            }
        }

        /// <summary>The size in octets of the message as Imap4Server sends it.</summary>
        public long StringsSize
        {
            get
            {
                EnsureLoaded();
                return Encoding.UTF8.GetByteCount(strText);
            }
        }

        internal void CopyFrom(MailMessageSource source)
        {
            strText = source.ToString();
        }

        internal byte[] GetBytes()
        {
            EnsureLoaded();
            return Encoding.UTF8.GetBytes(strText);
        }

        public override string ToString()
        {
            EnsureLoaded();
            return strText;
        }
    }
}
