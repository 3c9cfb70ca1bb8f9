// Replacement for the IMAP server component library, written for this project: the flag and state
// enumerations that Imap4Server and its items use.
using System;

namespace CleverComponents.InetSuite
{
    /// <summary>System flags of a message (RFC 3501 2.3.2). Stored by the caller as an integer.</summary>
    [Flags]
    public enum MailMessageFlags
    {
        None = 0,
        Answered = 1,
        Deleted = 2,
        Draft = 4,
        Flagged = 8,
        Recent = 16,
        Seen = 32
    }

    /// <summary>State of one IMAP session (RFC 3501 3).</summary>
    public enum Imap4ConnectionState
    {
        NotAuthenticated,
        Authenticated,
        Selected
    }

    /// <summary>How a client proves its identity: PlainText allows LOGIN and AUTHENTICATE PLAIN.</summary>
    public enum Imap4AuthMode
    {
        PlainText = 0
    }

    /// <summary>Mailbox name attributes reported by LIST and LSUB.</summary>
    [Flags]
    public enum Imap4MailBoxAttributes
    {
        None = 0,
        NoInferiors = 1
    }
}
