// Replacement for the IMAP server component library, written for this project: one message of a
// mailbox (name, UID, flags, internal date and sequence number).
using System;

namespace CleverComponents.InetSuite
{
    public class Imap4MessageItem
    {
        /// <summary>The handler's key of the message; GetMessageSource receives it.</summary>
        public string Name { get; set; }
        /// <summary>Zero or negative until Imap4Server assigns one from the mailbox's UIDNext.</summary>
        public int UID { get; set; } = -1;
        public MailMessageFlags Flags { get; set; }
        /// <summary>The internal date reported by FETCH INTERNALDATE.</summary>
        public DateTime Date { get; set; }
        /// <summary>The message sequence number in the selected mailbox.</summary>
        public int ID { get; set; }

        public Imap4MessageItem()
        {
        }

        public Imap4MessageItem(string name)
        {
            Name = name;
        }
    }
}
