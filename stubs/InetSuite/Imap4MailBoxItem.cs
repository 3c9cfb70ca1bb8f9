// Replacement for the IMAP server component library, written for this project: one mailbox as the
// GetMailBoxes handler describes it to Imap4Server.
namespace CleverComponents.InetSuite
{
    public class Imap4MailBoxItem
    {
        public string Name { get; set; }
        public Imap4MailBoxAttributes Attributes { get; set; }
        public bool IsSubscribed { get; set; }
        /// <summary>The UID the next new message of this mailbox gets.</summary>
        public int UIDNext { get; set; } = 1;
        public string UIDValidity { get; set; } = "";
        public object Data { get; set; }

        public Imap4MailBoxItem(string name)
        {
            Name = name;
        }
    }
}
