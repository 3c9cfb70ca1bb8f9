// Replacement for the IMAP server component library, written for this project: the messages of
// one mailbox, exchanged with the GetMessages and UpdateMessages handlers.
using System.Collections.Generic;

namespace CleverComponents.InetSuite
{
    public class Imap4MessageList : List<Imap4MessageItem>
    {
        public Imap4MessageItem FindByName(string name)
        {
            return Find(objItem => objItem.Name == name);
        }
    }
}
