// Replacement for the IMAP server component library, written for this project: the mailboxes a
// GetMailBoxes handler returns.
using System.Collections.Generic;

namespace CleverComponents.InetSuite
{
    public class Imap4MailBoxList : List<Imap4MailBoxItem>
    {
    }
}
