// Replacement for the IMAP server component library, written for this project: the accounts an
// Imap4Server knows by itself, used when the Authenticate handler supplies no account.
using System;
using System.Collections.ObjectModel;

namespace CleverComponents.InetSuite
{
    public class MailUserAccountList : Collection<MailUserAccountItem>
    {
        /// <summary>True: user names are compared ignoring letter case.</summary>
        public bool CaseInsensitive { get; set; }

        public MailUserAccountItem FindByUserName(string userName)
        {
            StringComparison enmCompare = CaseInsensitive ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
            foreach (MailUserAccountItem objAccount in this)
            {
                if (string.Equals(objAccount.UserName, userName, enmCompare)) return objAccount;
            }
            return null;
        }
    }
}
