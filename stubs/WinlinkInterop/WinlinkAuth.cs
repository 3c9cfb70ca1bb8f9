// Replacement for WinlinkInterop.WinlinkAuth, written for this project: the challenged password hash
// the relay compares with the stored hash (the same as MD5lib.MD5.ChallengedPasswordString).
namespace WinlinkInterop
{
    public static class WinlinkAuth
    {
        public static string ChallengedPasswordString(string strChallenge, string strPassword)
        {
            return new MD5lib.MD5().ChallengedPasswordString(strChallenge, strPassword);
        }
    }
}
