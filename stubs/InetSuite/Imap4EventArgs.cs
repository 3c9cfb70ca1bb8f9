// Replacement for the IMAP server component library, written for this project: the arguments of
// the events through which Imap4Server asks its handler for accounts, mailboxes and messages.
using System;

namespace CleverComponents.InetSuite
{
    public class Imap4ConnectionEventArgs : EventArgs
    {
        public Imap4CommandConnection Connection { get; }

        public Imap4ConnectionEventArgs(Imap4CommandConnection connection)
        {
            Connection = connection;
        }
    }

    /// <summary>
    /// Handled True: IsAuthorized decides. Handled False: the server compares the password with
    /// Account (or, when Account is not set, with the matching entry of UserAccounts).
    /// </summary>
    public class Imap4AuthenticateEventArgs : Imap4ConnectionEventArgs
    {
        public string UserName { get; }
        public string Password { get; }
        public MailUserAccountItem Account { get; set; }
        public bool IsAuthorized { get; set; }
        public bool Handled { get; set; }

        public Imap4AuthenticateEventArgs(Imap4CommandConnection connection, string userName, string password) : base(connection)
        {
            UserName = userName;
            Password = password;
        }
    }

    /// <summary>SelectedMailBox empty: all mailboxes of the user; otherwise only that one (if it exists).</summary>
    public class Imap4GetMailBoxesEventArgs : Imap4ConnectionEventArgs
    {
        public string SelectedMailBox { get; }
        public Imap4MailBoxList MailBoxes { get; } = new Imap4MailBoxList();

        public Imap4GetMailBoxesEventArgs(Imap4CommandConnection connection, string selectedMailBox) : base(connection)
        {
            SelectedMailBox = selectedMailBox;
        }
    }

    public class Imap4UpdateMailBoxEventArgs : Imap4ConnectionEventArgs
    {
        public Imap4MailBoxItem MailBox { get; }

        public Imap4UpdateMailBoxEventArgs(Imap4CommandConnection connection, Imap4MailBoxItem mailBox) : base(connection)
        {
            MailBox = mailBox;
        }
    }

    public class Imap4MailBoxEventArgs : Imap4ConnectionEventArgs
    {
        public string MailBox { get; }
        public bool Success { get; set; }

        public Imap4MailBoxEventArgs(Imap4CommandConnection connection, string mailBox) : base(connection)
        {
            MailBox = mailBox;
        }
    }

    public class Imap4RenameMailBoxEventArgs : Imap4ConnectionEventArgs
    {
        public string CurrentName { get; }
        public string NewName { get; }
        public bool Success { get; set; }

        public Imap4RenameMailBoxEventArgs(Imap4CommandConnection connection, string currentName, string newName) : base(connection)
        {
            CurrentName = currentName;
            NewName = newName;
        }
    }

    /// <summary>GetMessages: the handler fills Messages. UpdateMessages: the handler stores them.</summary>
    public class Imap4MessagesEventArgs : Imap4ConnectionEventArgs
    {
        public string MailBox { get; }
        public Imap4MessageList Messages { get; }
        public bool Success { get; set; }

        public Imap4MessagesEventArgs(Imap4CommandConnection connection, string mailBox, Imap4MessageList messages) : base(connection)
        {
            MailBox = mailBox;
            Messages = messages;
        }
    }

    /// <summary>Raised by EXPUNGE and CLOSE for each message flagged \Deleted; Message.ID is its sequence number.</summary>
    public class Imap4MessageEventArgs : Imap4ConnectionEventArgs
    {
        public Imap4MessageItem Message { get; }
        public bool Success { get; set; }

        public Imap4MessageEventArgs(Imap4CommandConnection connection, Imap4MessageItem message) : base(connection)
        {
            Message = message;
        }
    }

    public class Imap4GetMessageSourceEventArgs : Imap4ConnectionEventArgs
    {
        public string MessageName { get; }
        public MailMessageSource MessageSource { get; } = new MailMessageSource();
        public bool Success { get; set; }

        public Imap4GetMessageSourceEventArgs(Imap4CommandConnection connection, string messageName) : base(connection)
        {
            MessageName = messageName;
        }
    }

    public class Imap4AppendMessageEventArgs : Imap4ConnectionEventArgs
    {
        public string MailBox { get; }
        public MailMessageSource MessageSource { get; }
        public MailMessageFlags Flags { get; }
        public bool Success { get; set; }

        public Imap4AppendMessageEventArgs(Imap4CommandConnection connection, string mailBox, MailMessageSource messageSource, MailMessageFlags flags) : base(connection)
        {
            MailBox = mailBox;
            MessageSource = messageSource;
            Flags = flags;
        }
    }

    /// <summary>
    /// Raised once per message of the selected mailbox, in sequence order, for SEARCH and UID
    /// SEARCH. Criteria is the text after the command name. Handled False counts as a match.
    /// </summary>
    public class Imap4SearchMessageEventArgs : Imap4ConnectionEventArgs
    {
        public string Criteria { get; }
        public Imap4MessageItem Message { get; }
        public MailMessageSource MessageSource { get; }
        public bool Matches { get; set; }
        public bool Handled { get; set; }

        public Imap4SearchMessageEventArgs(Imap4CommandConnection connection, string criteria, Imap4MessageItem message, MailMessageSource messageSource) : base(connection)
        {
            Criteria = criteria;
            Message = message;
            MessageSource = messageSource;
        }
    }
}
