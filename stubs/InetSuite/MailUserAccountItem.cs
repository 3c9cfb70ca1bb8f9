// Replacement for the IMAP server component library, written for this project: one user account
// (name and password) that Imap4Server checks a login against.
namespace CleverComponents.InetSuite
{
    public class MailUserAccountItem
    {
        public string UserName { get; set; }
        public string Password { get; set; }
        public string Email { get; set; }

        public MailUserAccountItem(string userName, string password)
        {
            UserName = userName;
            Password = password;
        }
    }
}
