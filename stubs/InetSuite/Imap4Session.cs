// Replacement for the IMAP server component library, written for this project: one IMAP4rev1
// session (RFC 3501) of Imap4Server. It reads the client's commands, answers them, and raises the
// server's events so that the handler supplies accounts, mailboxes, messages and texts.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace CleverComponents.InetSuite
{
    internal class Imap4Session
    {
        /// <summary>Ends a command with a tagged NO.</summary>
        private class ImapNoException : Exception
        {
            public ImapNoException(string message) : base(message) { }
        }

        private const string strCapabilities = "IMAP4rev1 AUTH=PLAIN";
        private const string strSystemFlags = "\\Answered \\Flagged \\Deleted \\Seen \\Draft";
        private static readonly Regex rgxLiteral = new Regex(@"\{(\d+)(\+?)\}$");
        private static readonly Regex rgxBodySection = new Regex(@"^BODY(\.PEEK)?\[([^\]]*)\](?:<(\d+)(?:\.(\d+))?>)?$", RegexOptions.IgnoreCase);

        private readonly Imap4Server objServer;
        private readonly Socket objSocket;
        private readonly Imap4CommandConnection objConnection;
        private NetworkStream objStream;
        private Thread thrSession;
        private volatile bool blnClosed;
        private bool blnLogout;
        private readonly byte[] bytBuffer = new byte[8192];
        private int intBufferPos;
        private int intBufferLen;
        private string strCommand = "";

        /// <summary>The messages of the selected mailbox in sequence order (ID = sequence number).</summary>
        private Imap4MessageList lstMessages = new Imap4MessageList();
        private bool blnReadOnly;

        public Imap4Session(Imap4Server server, Socket socket)
        {
            objServer = server;
            objSocket = socket;
            objConnection = new Imap4CommandConnection(socket, this);
        }

        public void Start()
        {
            thrSession = new Thread(Run) { IsBackground = true, Name = "Imap4Server session" };
            thrSession.Start();
        }

        public void Join(int timeout)
        {
            if (thrSession != Thread.CurrentThread) thrSession.Join(timeout);
        }

        /// <summary>Closes the socket; the session thread then ends and raises ConnectionClosed.</summary>
        public void Close()
        {
            blnClosed = true;
            try { objSocket.Shutdown(SocketShutdown.Both); }
            catch { }
            objSocket.Close();
        }

        #region Session loop

        private void Run()
        {
            try
            {
                if (objServer.SessionTimeOut > 0) objSocket.ReceiveTimeout = objServer.SessionTimeOut;
                objStream = new NetworkStream(objSocket, false);
                objServer.OnConnectionAccepted(new ConnectionAcceptedEventArgs(objConnection));
                if (!blnClosed)
                {
                    SendLine("* OK [CAPABILITY " + strCapabilities + "] " + objServer.ServerName + " ready");
                    while (!blnClosed && !blnLogout && ReadCommand())
                    {
                    }
                }
            }
            catch (IOException ex) when (ex.InnerException is SocketException objSocketError && !blnClosed &&
                (objSocketError.SocketErrorCode == SocketError.TimedOut || objSocketError.SocketErrorCode == SocketError.WouldBlock))
            {
                try { SendLine("* BYE Autologout; idle for too long"); }
                catch { }
            }
            catch (Exception ex)
            {
                if (!blnClosed && !(ex is IOException || ex is SocketException || ex is ObjectDisposedException)) objServer.OnServerError(ex);
            }
            finally
            {
                Close();
                objServer.RemoveSession(this);
                try { objServer.OnConnectionClosed(new ConnectionEventArgs(objConnection)); }
                catch (Exception ex) { objServer.OnServerError(ex); }
            }
        }

        /// <summary>Reads one command with its literals and runs it. False when the client has gone.</summary>
        private bool ReadCommand()
        {
            List<byte[]> lstLiterals = new List<byte[]>();
            StringBuilder sbdCommand = new StringBuilder();
            string strLine = ReadLine();
            while (strLine != null)
            {
                sbdCommand.Append(strLine);
                Match objMatch = rgxLiteral.Match(strLine);
                int intLength;
                if (!objMatch.Success || !int.TryParse(objMatch.Groups[1].Value, out intLength)) break;
                if (objMatch.Groups[2].Value != "+") SendLine("+ Ready for literal data");
                lstLiterals.Add(ReadBytes(intLength));
                strLine = ReadLine();
            }
            if (strLine == null) return false;

            string strRaw = sbdCommand.ToString();
            if (strRaw.Trim().Length == 0) return true;
            string strTag = strRaw.Split(' ')[0];
            strCommand = "";
            try
            {
                List<ImapToken> lstTokens = ImapToken.Parse(strRaw, lstLiterals);
                if (lstTokens.Count < 2 || lstTokens[0].Kind != ImapTokenKind.Atom || lstTokens[1].Kind != ImapTokenKind.Atom) throw new FormatException("Command expected");
                strTag = lstTokens[0].Text;
                strCommand = lstTokens[1].Text.ToUpperInvariant();
                objServer.OnCommandReceived(new TcpCommandEventArgs(objConnection, new TcpCommandParams(strCommand, strRaw)));
                Execute(strTag, lstTokens.GetRange(2, lstTokens.Count - 2));
            }
            catch (FormatException ex)
            {
                Tagged(strTag, "BAD", ex.Message);
            }
            catch (ImapNoException ex)
            {
                Tagged(strTag, "NO", ex.Message);
            }
            catch (Exception ex) when (!(ex is IOException || ex is SocketException || ex is ObjectDisposedException))
            {
                objServer.OnServerError(ex);
                Tagged(strTag, "NO", "Server error");
            }
            return true;
        }

        private void Execute(string tag, List<ImapToken> args)
        {
            Imap4ConnectionState enmState = objConnection.ConnectionState;
            switch (strCommand)
            {
                case "CAPABILITY":
                    SendLine("* CAPABILITY " + strCapabilities);
                    break;
                case "NOOP":
                    if (enmState == Imap4ConnectionState.Selected) Refresh();
                    break;
                case "LOGOUT":
                    SendLine("* BYE Logging out");
                    blnLogout = true;
                    break;
                case "LOGIN":
                case "AUTHENTICATE":
                    if (enmState != Imap4ConnectionState.NotAuthenticated) throw new FormatException("Already authenticated");
                    if (strCommand == "LOGIN") Login(StringArg(args, 0), StringArg(args, 1));
                    else Authenticate(args);
                    break;
                case "SELECT":
                case "EXAMINE":
                case "CREATE":
                case "DELETE":
                case "RENAME":
                case "SUBSCRIBE":
                case "UNSUBSCRIBE":
                case "LIST":
                case "LSUB":
                case "STATUS":
                case "APPEND":
                    if (enmState == Imap4ConnectionState.NotAuthenticated) throw new FormatException("Not authenticated");
                    ExecuteAuthenticated(args);
                    break;
                case "CHECK":
                case "CLOSE":
                case "EXPUNGE":
                case "SEARCH":
                case "FETCH":
                case "STORE":
                case "COPY":
                case "UID":
                    if (enmState != Imap4ConnectionState.Selected) throw new FormatException("No mailbox selected");
                    ExecuteSelected(args);
                    break;
                default:
                    throw new FormatException("Unknown command");
            }
            Tagged(tag, "OK", (strCommand == "SELECT" ? "[READ-WRITE] " : strCommand == "EXAMINE" ? "[READ-ONLY] " : "") + strCommand + " completed");
        }

        private void ExecuteAuthenticated(List<ImapToken> args)
        {
            switch (strCommand)
            {
                case "SELECT":
                case "EXAMINE":
                    Select(MailBoxArg(args, 0), strCommand == "EXAMINE");
                    break;
                case "CREATE":
                    Imap4MailBoxEventArgs objCreate = new Imap4MailBoxEventArgs(objConnection, MailBoxArg(args, 0).TrimEnd('/'));
                    objServer.OnCreateMailBox(objCreate);
                    if (!objCreate.Success) throw new ImapNoException("Mailbox not created");
                    break;
                case "DELETE":
                    Imap4MailBoxEventArgs objDelete = new Imap4MailBoxEventArgs(objConnection, MailBoxArg(args, 0));
                    objServer.OnDeleteMailBox(objDelete);
                    if (!objDelete.Success) throw new ImapNoException("Mailbox not deleted");
                    break;
                case "RENAME":
                    Imap4RenameMailBoxEventArgs objRename = new Imap4RenameMailBoxEventArgs(objConnection, MailBoxArg(args, 0), MailBoxArg(args, 1).TrimEnd('/'));
                    objServer.OnRenameMailBox(objRename);
                    if (!objRename.Success) throw new ImapNoException("Mailbox not renamed");
                    break;
                case "SUBSCRIBE":
                case "UNSUBSCRIBE":
                    Imap4MailBoxItem objMailBox = FindMailBox(MailBoxArg(args, 0));
                    if (objMailBox == null) throw new ImapNoException("Mailbox does not exist");
                    objMailBox.IsSubscribed = strCommand == "SUBSCRIBE";
                    objServer.OnUpdateMailBox(new Imap4UpdateMailBoxEventArgs(objConnection, objMailBox));
                    break;
                case "LIST":
                case "LSUB":
                    List(StringArg(args, 0), StringArg(args, 1));
                    break;
                case "STATUS":
                    Status(MailBoxArg(args, 0), args);
                    break;
                case "APPEND":
                    Append(args);
                    break;
            }
        }

        private void ExecuteSelected(List<ImapToken> args)
        {
            bool blnUid = strCommand == "UID";
            if (blnUid)
            {
                if (args.Count == 0 || args[0].Kind != ImapTokenKind.Atom) throw new FormatException("UID command expected");
                string strSub = args[0].Text.ToUpperInvariant();
                if (strSub != "FETCH" && strSub != "STORE" && strSub != "SEARCH" && strSub != "COPY") throw new FormatException("Unknown UID command");
                args = args.GetRange(1, args.Count - 1);
                ExecuteMessages(strSub, args, true);
                return;
            }
            switch (strCommand)
            {
                case "CHECK":
                    Refresh();
                    break;
                case "CLOSE":
                    if (!blnReadOnly) Expunge(false);
                    Deselect();
                    break;
                case "EXPUNGE":
                    if (blnReadOnly) throw new ImapNoException("Mailbox is read-only");
                    Expunge(true);
                    break;
                default:
                    ExecuteMessages(strCommand, args, false);
                    break;
            }
        }

        private void ExecuteMessages(string command, List<ImapToken> args, bool uid)
        {
            switch (command)
            {
                case "FETCH":
                    Fetch(args, uid);
                    break;
                case "STORE":
                    Store(args, uid);
                    break;
                case "SEARCH":
                    Search(args, uid);
                    break;
                case "COPY":
                    Copy(args, uid);
                    break;
            }
        }

        #endregion

        #region Login

        private void Login(string userName, string password)
        {
            if (!CheckLogin(userName, password)) throw new ImapNoException("[AUTHENTICATIONFAILED] Authentication failed");
        }

        /// <summary>AUTHENTICATE PLAIN (RFC 4616), with or without an initial response.</summary>
        private void Authenticate(List<ImapToken> args)
        {
            if (!string.Equals(StringArg(args, 0), "PLAIN", StringComparison.OrdinalIgnoreCase)) throw new ImapNoException("Unsupported authentication mechanism");
            string strResponse = args.Count > 1 ? args[1].Text : null;
            if (strResponse == null)
            {
                SendLine("+ ");
                strResponse = ReadLine();
                if (strResponse == null) throw new IOException("Connection closed");
            }
            if (strResponse == "*") throw new FormatException("AUTHENTICATE cancelled");
            string[] strParts;
            try
            {
                strParts = Encoding.UTF8.GetString(Convert.FromBase64String(strResponse == "=" ? "" : strResponse)).Split('\0');
            }
            catch (FormatException)
            {
                throw new FormatException("Invalid base64 data");
            }
            if (strParts.Length != 3) throw new FormatException("Invalid PLAIN response");
            if (strParts[0] != "" && strParts[0] != strParts[1]) throw new ImapNoException("[AUTHENTICATIONFAILED] Authentication failed");
            Login(strParts[1], strParts[2]);
        }

        /// <summary>
        /// Raises Authenticate. A handled event decides through IsAuthorized; otherwise the password
        /// must equal the one of Account, or of the UserAccounts entry when Account is not set.
        /// </summary>
        private bool CheckLogin(string userName, string password)
        {
            Imap4AuthenticateEventArgs e = new Imap4AuthenticateEventArgs(objConnection, userName, password);
            objServer.OnAuthenticate(e);
            MailUserAccountItem objAccount = e.Account;
            bool blnAuthorized;
            if (e.Handled)
            {
                blnAuthorized = e.IsAuthorized;
            }
            else
            {
                if (objAccount == null) objAccount = objServer.UserAccounts.FindByUserName(userName);
                blnAuthorized = objAccount != null && !string.IsNullOrEmpty(objAccount.Password) && objAccount.Password == password;
            }
            if (blnAuthorized)
            {
                objConnection.UserName = objAccount?.UserName ?? userName;
                objConnection.ConnectionState = Imap4ConnectionState.Authenticated;
            }
            return blnAuthorized;
        }

        #endregion

        #region Mailboxes

        private Imap4MailBoxItem FindMailBox(string name)
        {
            Imap4GetMailBoxesEventArgs e = new Imap4GetMailBoxesEventArgs(objConnection, name);
            objServer.OnGetMailBoxes(e);
            return e.MailBoxes.Find(objItem => string.Equals(NormalizeMailBox(objItem.Name), name, StringComparison.Ordinal)) ?? e.MailBoxes.FirstOrDefault();
        }

        /// <summary>
        /// Gets a mailbox and its messages, gives every message without a UID the next UID (and
        /// stores them through UpdateMessages and UpdateMailBox), and orders them by UID. Null when
        /// the mailbox does not exist.
        /// </summary>
        private Imap4MailBoxItem LoadMailBox(string name, out Imap4MessageList messages)
        {
            messages = null;
            lock (objServer.objMailBoxLock)
            {
                Imap4MailBoxItem objMailBox = FindMailBox(name);
                if (objMailBox == null) return null;
                Imap4MessagesEventArgs e = new Imap4MessagesEventArgs(objConnection, name, new Imap4MessageList());
                objServer.OnGetMessages(e);
                if (!e.Success) throw new ImapNoException("Mailbox cannot be read");
                messages = e.Messages;

                HashSet<int> lstUsed = new HashSet<int>();
                List<Imap4MessageItem> lstNew = new List<Imap4MessageItem>();
                foreach (Imap4MessageItem objMessage in messages)
                {
                    if (objMessage.UID > 0 && lstUsed.Add(objMessage.UID)) continue;
                    lstNew.Add(objMessage);
                }
                int intUidNext = Math.Max(objMailBox.UIDNext, lstUsed.Count == 0 ? 1 : lstUsed.Max() + 1);
                bool blnChanged = intUidNext != objMailBox.UIDNext || lstNew.Count > 0;
                foreach (Imap4MessageItem objMessage in lstNew.OrderBy(objItem => objItem.Date))
                {
                    objMessage.UID = intUidNext++;
                    objMessage.Flags |= MailMessageFlags.Recent;
                }
                objMailBox.UIDNext = intUidNext;
                messages.Sort((objA, objB) => objA.UID.CompareTo(objB.UID));
                Renumber(messages);
                if (lstNew.Count > 0) UpdateMessages(name, lstNew);
                if (blnChanged) objServer.OnUpdateMailBox(new Imap4UpdateMailBoxEventArgs(objConnection, objMailBox));
                return objMailBox;
            }
        }

        private void Select(string name, bool readOnly)
        {
            Deselect();
            Imap4MessageList lstLoaded;
            Imap4MailBoxItem objMailBox = LoadMailBox(name, out lstLoaded);
            if (objMailBox == null) throw new ImapNoException("Mailbox does not exist");
            lstMessages = lstLoaded;
            blnReadOnly = readOnly;
            objConnection.CurrentMailBox = name;
            objConnection.ConnectionState = Imap4ConnectionState.Selected;

            SendLine("* FLAGS (" + strSystemFlags + ")");
            SendLine("* " + lstMessages.Count + " EXISTS");
            SendLine("* " + lstMessages.Count(objItem => (objItem.Flags & MailMessageFlags.Recent) != 0) + " RECENT");
            Imap4MessageItem objUnseen = lstMessages.Find(objItem => (objItem.Flags & MailMessageFlags.Seen) == 0);
            if (objUnseen != null) SendLine("* OK [UNSEEN " + objUnseen.ID + "] First unseen message");
            SendLine("* OK [UIDVALIDITY " + UidValidity(objMailBox) + "] UIDs valid");
            SendLine("* OK [UIDNEXT " + objMailBox.UIDNext + "] Predicted next UID");
            SendLine("* OK [PERMANENTFLAGS (" + (readOnly ? "" : strSystemFlags) + ")] Flags that can be changed");
        }

        private void Deselect()
        {
            lstMessages = new Imap4MessageList();
            objConnection.CurrentMailBox = "";
            if (objConnection.ConnectionState == Imap4ConnectionState.Selected) objConnection.ConnectionState = Imap4ConnectionState.Authenticated;
        }

        /// <summary>Reports messages that appeared (EXISTS) or vanished (EXPUNGE) since the last look.</summary>
        private void Refresh()
        {
            Imap4MessageList lstFresh;
            if (LoadMailBox(objConnection.CurrentMailBox, out lstFresh) == null) return;
            for (int i = lstMessages.Count - 1; i >= 0; i--)
            {
                if (lstFresh.FindByName(lstMessages[i].Name) != null) continue;
                SendLine("* " + (i + 1) + " EXPUNGE");
                lstMessages.RemoveAt(i);
            }
            int intCount = lstMessages.Count;
            foreach (Imap4MessageItem objMessage in lstFresh)
            {
                if (lstMessages.FindByName(objMessage.Name) == null) lstMessages.Add(objMessage);
            }
            Renumber(lstMessages);
            if (lstMessages.Count == intCount) return;
            SendLine("* " + lstMessages.Count + " EXISTS");
            SendLine("* " + lstMessages.Count(objItem => (objItem.Flags & MailMessageFlags.Recent) != 0) + " RECENT");
        }

        private void List(string reference, string pattern)
        {
            if (pattern == "" && strCommand == "LIST")
            {
                SendLine("* LIST (\\Noselect) \"/\" \"\"");
                return;
            }
            string strPattern = "^" + Regex.Escape(reference + pattern).Replace("\\*", ".*").Replace("%", "[^/]*") + "$";
            Imap4GetMailBoxesEventArgs e = new Imap4GetMailBoxesEventArgs(objConnection, "");
            objServer.OnGetMailBoxes(e);
            foreach (Imap4MailBoxItem objMailBox in e.MailBoxes)
            {
                if (strCommand == "LSUB" && !objMailBox.IsSubscribed) continue;
                bool blnInbox = string.Equals(objMailBox.Name, "INBOX", StringComparison.OrdinalIgnoreCase);
                if (!Regex.IsMatch(objMailBox.Name, strPattern, blnInbox ? RegexOptions.IgnoreCase : RegexOptions.None)) continue;
                string strAttributes = (objMailBox.Attributes & Imap4MailBoxAttributes.NoInferiors) != 0 ? "\\Noinferiors" : "";
                SendLine("* " + strCommand + " (" + strAttributes + ") \"/\" " + MimePart.Quote(objMailBox.Name));
            }
        }

        private void Status(string name, List<ImapToken> args)
        {
            if (args.Count < 2 || args[1].Kind != ImapTokenKind.List) throw new FormatException("Status items expected");
            Imap4MessageList lstLoaded;
            Imap4MailBoxItem objMailBox = LoadMailBox(name, out lstLoaded);
            if (objMailBox == null) throw new ImapNoException("Mailbox does not exist");
            List<string> lstItems = new List<string>();
            foreach (ImapToken objItem in args[1].Items)
            {
                string strItem = objItem.Text.ToUpperInvariant();
                switch (strItem)
                {
                    case "MESSAGES":
                        lstItems.Add(strItem + " " + lstLoaded.Count);
                        break;
                    case "RECENT":
                        lstItems.Add(strItem + " " + lstLoaded.Count(objMessage => (objMessage.Flags & MailMessageFlags.Recent) != 0));
                        break;
                    case "UIDNEXT":
                        lstItems.Add(strItem + " " + objMailBox.UIDNext);
                        break;
                    case "UIDVALIDITY":
                        lstItems.Add(strItem + " " + UidValidity(objMailBox));
                        break;
                    case "UNSEEN":
                        lstItems.Add(strItem + " " + lstLoaded.Count(objMessage => (objMessage.Flags & MailMessageFlags.Seen) == 0));
                        break;
                    default:
                        throw new FormatException("Unknown status item");
                }
            }
            SendLine("* STATUS " + MimePart.Quote(name) + " (" + string.Join(" ", lstItems) + ")");
        }

        private void Append(List<ImapToken> args)
        {
            string strMailBox = MailBoxArg(args, 0);
            int intIndex = 1;
            MailMessageFlags enmFlags = MailMessageFlags.None;
            if (intIndex < args.Count && args[intIndex].Kind == ImapTokenKind.List) enmFlags = ParseFlags(args[intIndex++].Items);
            if (intIndex < args.Count - 1 && args[intIndex].Kind == ImapTokenKind.String && args[intIndex].Bytes == null) intIndex++;
            if (intIndex != args.Count - 1 || args[intIndex].Bytes == null) throw new FormatException("Message literal expected");
            if (FindMailBox(strMailBox) == null) throw new ImapNoException("[TRYCREATE] Mailbox does not exist");
            MailMessageSource objSource = new MailMessageSource();
            objSource.LoadFromStream(new MemoryStream(args[intIndex].Bytes));
            Imap4AppendMessageEventArgs e = new Imap4AppendMessageEventArgs(objConnection, strMailBox, objSource, enmFlags);
            objServer.OnAppendMessage(e);
            if (!e.Success) throw new ImapNoException("Message not appended");
            if (objConnection.ConnectionState == Imap4ConnectionState.Selected && objConnection.CurrentMailBox == strMailBox) Refresh();
        }

        #endregion

        #region Messages

        private void Fetch(List<ImapToken> args, bool uid)
        {
            if (args.Count < 2) throw new FormatException("Fetch items expected");
            List<Imap4MessageItem> lstSet = Resolve(args[0], uid);
            List<string> lstItems = new List<string>();
            foreach (ImapToken objItem in args[1].Kind == ImapTokenKind.List ? args[1].Items : args.GetRange(1, args.Count - 1))
            {
                if (objItem.Kind != ImapTokenKind.Atom) throw new FormatException("Fetch item expected");
                switch (objItem.Text.ToUpperInvariant())
                {
                    case "ALL":
                        lstItems.AddRange(new[] { "FLAGS", "INTERNALDATE", "RFC822.SIZE", "ENVELOPE" });
                        break;
                    case "FAST":
                        lstItems.AddRange(new[] { "FLAGS", "INTERNALDATE", "RFC822.SIZE" });
                        break;
                    case "FULL":
                        lstItems.AddRange(new[] { "FLAGS", "INTERNALDATE", "RFC822.SIZE", "ENVELOPE", "BODY" });
                        break;
                    default:
                        lstItems.Add(objItem.Text);
                        break;
                }
            }
            if (uid && !lstItems.Exists(strItem => strItem.ToUpperInvariant() == "UID")) lstItems.Insert(0, "UID");
            bool blnSetsSeen = false;
            foreach (string strItem in lstItems)
            {
                string strUpper = strItem.ToUpperInvariant();
                Match objMatch = rgxBodySection.Match(strItem);
                if (objMatch.Success) blnSetsSeen |= !objMatch.Groups[1].Success;
                else if (strUpper == "RFC822" || strUpper == "RFC822.TEXT") blnSetsSeen = true;
                else if (Array.IndexOf(new[] { "UID", "FLAGS", "INTERNALDATE", "RFC822.SIZE", "ENVELOPE", "BODY", "BODYSTRUCTURE", "RFC822.HEADER" }, strUpper) < 0) throw new FormatException("Unknown fetch item " + strItem);
            }
            if (blnSetsSeen && !blnReadOnly && !lstItems.Exists(strItem => strItem.ToUpperInvariant() == "FLAGS")) lstItems.Add("FLAGS");

            bool blnFailed = false;
            List<Imap4MessageItem> lstSeen = new List<Imap4MessageItem>();
            foreach (Imap4MessageItem objMessage in lstSet)
            {
                MailMessageFlags enmOld = objMessage.Flags;
                if (blnSetsSeen && !blnReadOnly) objMessage.Flags |= MailMessageFlags.Seen;
                byte[] bytResponse = FetchMessage(objMessage, lstItems);
                if (bytResponse == null)
                {
                    objMessage.Flags = enmOld;
                    blnFailed = true;
                    continue;
                }
                if (objMessage.Flags != enmOld) lstSeen.Add(objMessage);
                objStream.Write(bytResponse, 0, bytResponse.Length);
            }
            if (lstSeen.Count > 0) UpdateMessages(objConnection.CurrentMailBox, lstSeen);
            if (blnFailed) throw new ImapNoException("Some messages could not be fetched");
        }

        /// <summary>The "* n FETCH (...)" line of one message, or null when its text cannot be had.</summary>
        private byte[] FetchMessage(Imap4MessageItem message, List<string> items)
        {
            MemoryStream objOut = new MemoryStream();
            MimePart objMime = null;
            byte[] bytSource = null;
            Write(objOut, "* " + message.ID + " FETCH (");
            for (int i = 0; i < items.Count; i++)
            {
                string strItem = items[i].ToUpperInvariant();
                if (i > 0) Write(objOut, " ");
                if (strItem == "UID") Write(objOut, "UID " + message.UID);
                else if (strItem == "FLAGS") Write(objOut, "FLAGS (" + FlagsText(message.Flags) + ")");
                else if (strItem == "INTERNALDATE") Write(objOut, "INTERNALDATE \"" + InternalDate(message.Date) + "\"");
                else
                {
                    if (bytSource == null)
                    {
                        MailMessageSource objSource = LoadSource(message);
                        if (objSource == null) return null;
                        bytSource = objSource.GetBytes();
                        objMime = new MimePart(bytSource);
                    }
                    Match objMatch = rgxBodySection.Match(items[i]);
                    if (strItem == "RFC822.SIZE") Write(objOut, "RFC822.SIZE " + bytSource.Length);
                    else if (strItem == "ENVELOPE") Write(objOut, "ENVELOPE " + objMime.Envelope());
                    else if (strItem == "BODY" || strItem == "BODYSTRUCTURE") Write(objOut, strItem + " " + objMime.Structure());
                    else if (strItem == "RFC822") WriteLiteral(objOut, "RFC822", bytSource);
                    else if (strItem == "RFC822.HEADER") WriteLiteral(objOut, "RFC822.HEADER", objMime.Section("HEADER"));
                    else if (strItem == "RFC822.TEXT") WriteLiteral(objOut, "RFC822.TEXT", objMime.Section("TEXT"));
                    else
                    {
                        string strSection = objMatch.Groups[2].Value;
                        byte[] bytData = objMime.Section(strSection);
                        string strName = "BODY[" + strSection + "]";
                        if (objMatch.Groups[3].Success && bytData != null)
                        {
                            int intOrigin = (int)Math.Min(long.Parse(objMatch.Groups[3].Value), bytData.Length);
                            int intCount = objMatch.Groups[4].Success ? (int)Math.Min(long.Parse(objMatch.Groups[4].Value), bytData.Length - intOrigin) : bytData.Length - intOrigin;
                            bytData = bytData.Skip(intOrigin).Take(intCount).ToArray();
                            strName += "<" + objMatch.Groups[3].Value + ">";
                        }
                        WriteLiteral(objOut, strName, bytData);
                    }
                }
            }
            Write(objOut, ")\r\n");
            return objOut.ToArray();
        }

        private void Store(List<ImapToken> args, bool uid)
        {
            if (args.Count < 3) throw new FormatException("STORE arguments expected");
            List<Imap4MessageItem> lstSet = Resolve(args[0], uid);
            string strItem = args[1].Text.ToUpperInvariant();
            bool blnSilent = strItem.EndsWith(".SILENT");
            if (blnSilent) strItem = strItem.Substring(0, strItem.Length - 7);
            if (strItem != "FLAGS" && strItem != "+FLAGS" && strItem != "-FLAGS") throw new FormatException("Unknown store item");
            MailMessageFlags enmFlags = ParseFlags(args[2].Kind == ImapTokenKind.List ? args[2].Items : args.GetRange(2, args.Count - 2));
            if (blnReadOnly) throw new ImapNoException("Mailbox is read-only");
            List<Imap4MessageItem> lstChanged = new List<Imap4MessageItem>();
            foreach (Imap4MessageItem objMessage in lstSet)
            {
                MailMessageFlags enmOld = objMessage.Flags;
                if (strItem == "FLAGS") objMessage.Flags = enmFlags | (enmOld & MailMessageFlags.Recent);
                else if (strItem == "+FLAGS") objMessage.Flags = enmOld | enmFlags;
                else objMessage.Flags = enmOld & ~enmFlags;
                if (objMessage.Flags != enmOld) lstChanged.Add(objMessage);
                if (!blnSilent) SendLine("* " + objMessage.ID + " FETCH (FLAGS (" + FlagsText(objMessage.Flags) + ")" + (uid ? " UID " + objMessage.UID : "") + ")");
            }
            if (lstChanged.Count > 0 && !UpdateMessages(objConnection.CurrentMailBox, lstChanged)) throw new ImapNoException("Flags not stored");
        }

        /// <summary>
        /// Raises SearchMessage once per message in sequence order; an event left unhandled counts
        /// as a match.
        /// </summary>
        private void Search(List<ImapToken> args, bool uid)
        {
            if (args.Count == 0) throw new FormatException("Search criteria expected");
            string strCriteria = ImapToken.Join(args);
            List<string> lstFound = new List<string>();
            foreach (Imap4MessageItem objMessage in lstMessages)
            {
                Imap4MessageItem objItem = objMessage;
                MailMessageSource objSource = new MailMessageSource(objLazy =>
                {
                    MailMessageSource objLoaded = LoadSource(objItem);
                    if (objLoaded != null) objLazy.CopyFrom(objLoaded);
                });
                Imap4SearchMessageEventArgs e = new Imap4SearchMessageEventArgs(objConnection, strCriteria, objMessage, objSource);
                objServer.OnSearchMessage(e);
                if (!e.Handled || e.Matches) lstFound.Add((uid ? objMessage.UID : objMessage.ID).ToString());
            }
            SendLine("* SEARCH" + (lstFound.Count > 0 ? " " + string.Join(" ", lstFound) : ""));
        }

        private void Copy(List<ImapToken> args, bool uid)
        {
            if (args.Count < 2) throw new FormatException("COPY arguments expected");
            List<Imap4MessageItem> lstSet = Resolve(args[0], uid);
            string strMailBox = MailBoxArg(args, 1);
            if (FindMailBox(strMailBox) == null) throw new ImapNoException("[TRYCREATE] Mailbox does not exist");
            foreach (Imap4MessageItem objMessage in lstSet)
            {
                MailMessageSource objSource = LoadSource(objMessage);
                if (objSource == null) throw new ImapNoException("Message cannot be read");
                Imap4AppendMessageEventArgs e = new Imap4AppendMessageEventArgs(objConnection, strMailBox, objSource, objMessage.Flags & ~MailMessageFlags.Recent);
                objServer.OnAppendMessage(e);
                if (!e.Success) throw new ImapNoException("Message not copied");
            }
        }

        /// <summary>
        /// Raises DeleteMessage (Message.ID = sequence number) for each message flagged \Deleted and
        /// drops those the handler deleted, reporting "* n EXPUNGE" when report is set.
        /// </summary>
        private void Expunge(bool report)
        {
            int intRemoved = 0;
            foreach (Imap4MessageItem objMessage in lstMessages.ToList())
            {
                if ((objMessage.Flags & MailMessageFlags.Deleted) == 0) continue;
                int intSequence = objMessage.ID;
                Imap4MessageEventArgs e = new Imap4MessageEventArgs(objConnection, objMessage);
                objServer.OnDeleteMessage(e);
                if (!e.Success) continue;
                lstMessages.Remove(objMessage);
                if (report) SendLine("* " + (intSequence - intRemoved) + " EXPUNGE");
                intRemoved++;
            }
            Renumber(lstMessages);
        }

        private MailMessageSource LoadSource(Imap4MessageItem message)
        {
            Imap4GetMessageSourceEventArgs e = new Imap4GetMessageSourceEventArgs(objConnection, message.Name);
            objServer.OnGetMessageSource(e);
            return e.Success ? e.MessageSource : null;
        }

        /// <summary>Hands copies of the messages (without \Recent, which is not stored) to UpdateMessages.</summary>
        private bool UpdateMessages(string mailBox, List<Imap4MessageItem> messages)
        {
            Imap4MessageList lstCopies = new Imap4MessageList();
            foreach (Imap4MessageItem objMessage in messages)
            {
                lstCopies.Add(new Imap4MessageItem(objMessage.Name) { UID = objMessage.UID, Flags = objMessage.Flags & ~MailMessageFlags.Recent, Date = objMessage.Date, ID = objMessage.ID });
            }
            Imap4MessagesEventArgs e = new Imap4MessagesEventArgs(objConnection, mailBox, lstCopies);
            objServer.OnUpdateMessages(e);
            return e.Success;
        }

        /// <summary>The messages of a sequence set ("1:3,5,7:*") of numbers or UIDs, in sequence order.</summary>
        private List<Imap4MessageItem> Resolve(ImapToken set, bool uid)
        {
            if (set.Kind != ImapTokenKind.Atom) throw new FormatException("Sequence set expected");
            long lngLast = lstMessages.Count == 0 ? 0 : uid ? lstMessages[lstMessages.Count - 1].UID : lstMessages.Count;
            List<long[]> lstRanges = new List<long[]>();
            foreach (string strPart in set.Text.Split(','))
            {
                string[] strBounds = strPart.Split(':');
                if (strBounds.Length > 2) throw new FormatException("Invalid sequence set");
                long lngFirst = SequenceNumber(strBounds[0], lngLast);
                long lngSecond = strBounds.Length == 2 ? SequenceNumber(strBounds[1], lngLast) : lngFirst;
                lstRanges.Add(new[] { Math.Min(lngFirst, lngSecond), Math.Max(lngFirst, lngSecond) });
            }
            return lstMessages.FindAll(objMessage =>
            {
                long lngKey = uid ? objMessage.UID : objMessage.ID;
                return lstRanges.Exists(lngRange => lngKey >= lngRange[0] && lngKey <= lngRange[1]);
            });
        }

        private static long SequenceNumber(string text, long last)
        {
            if (text == "*") return last;
            long lngValue;
            if (!long.TryParse(text, NumberStyles.None, CultureInfo.InvariantCulture, out lngValue) || lngValue == 0) throw new FormatException("Invalid sequence set");
            return lngValue;
        }

        private static void Renumber(Imap4MessageList messages)
        {
            for (int i = 0; i < messages.Count; i++) messages[i].ID = i + 1;
        }

        #endregion

        #region Helpers

        private static MailMessageFlags ParseFlags(List<ImapToken> tokens)
        {
            MailMessageFlags enmFlags = MailMessageFlags.None;
            foreach (ImapToken objToken in tokens)
            {
                switch (objToken.Text.ToUpperInvariant())
                {
                    case "\\ANSWERED": enmFlags |= MailMessageFlags.Answered; break;
                    case "\\FLAGGED": enmFlags |= MailMessageFlags.Flagged; break;
                    case "\\DELETED": enmFlags |= MailMessageFlags.Deleted; break;
                    case "\\SEEN": enmFlags |= MailMessageFlags.Seen; break;
                    case "\\DRAFT": enmFlags |= MailMessageFlags.Draft; break;
                }
            }
            return enmFlags;
        }

        private static string FlagsText(MailMessageFlags flags)
        {
            List<string> lstFlags = new List<string>();
            if ((flags & MailMessageFlags.Answered) != 0) lstFlags.Add("\\Answered");
            if ((flags & MailMessageFlags.Flagged) != 0) lstFlags.Add("\\Flagged");
            if ((flags & MailMessageFlags.Deleted) != 0) lstFlags.Add("\\Deleted");
            if ((flags & MailMessageFlags.Seen) != 0) lstFlags.Add("\\Seen");
            if ((flags & MailMessageFlags.Draft) != 0) lstFlags.Add("\\Draft");
            if ((flags & MailMessageFlags.Recent) != 0) lstFlags.Add("\\Recent");
            return string.Join(" ", lstFlags);
        }

        private static string InternalDate(DateTime date)
        {
            TimeSpan tspOffset = date.Kind == DateTimeKind.Utc ? TimeSpan.Zero : TimeZoneInfo.Local.GetUtcOffset(date);
            return date.ToString("dd-MMM-yyyy HH:mm:ss", CultureInfo.InvariantCulture) + " " + (tspOffset < TimeSpan.Zero ? "-" : "+") +
                Math.Abs(tspOffset.Hours).ToString("00") + Math.Abs(tspOffset.Minutes).ToString("00");
        }

        private static string UidValidity(Imap4MailBoxItem mailBox)
        {
            uint intValue;
            return uint.TryParse(mailBox.UIDValidity, NumberStyles.None, CultureInfo.InvariantCulture, out intValue) && intValue > 0 ? intValue.ToString() : "1";
        }

        private static string StringArg(List<ImapToken> args, int index)
        {
            if (index >= args.Count || args[index].Kind == ImapTokenKind.List) throw new FormatException("Missing argument");
            return args[index].Text;
        }

        private static string MailBoxArg(List<ImapToken> args, int index)
        {
            return NormalizeMailBox(StringArg(args, index));
        }

        /// <summary>INBOX is case-insensitive (RFC 3501 5.1).</summary>
        private static string NormalizeMailBox(string name)
        {
            return string.Equals(name, "INBOX", StringComparison.OrdinalIgnoreCase) ? "INBOX" : name;
        }

        private static void Write(MemoryStream output, string text)
        {
            byte[] bytText = Encoding.UTF8.GetBytes(text);
            output.Write(bytText, 0, bytText.Length);
        }

        private static void WriteLiteral(MemoryStream output, string name, byte[] data)
        {
            if (data == null)
            {
                Write(output, name + " NIL");
                return;
            }
            Write(output, name + " {" + data.Length + "}\r\n");
            output.Write(data, 0, data.Length);
        }

        private void Tagged(string tag, string status, string text)
        {
            string strLine = tag + " " + status + " " + text;
            SendLine(strLine);
            try { objServer.OnResponseSent(new TcpResponseEventArgs(objConnection, strCommand, strLine)); }
            catch (Exception ex) { objServer.OnServerError(ex); }
        }

        private void SendLine(string line)
        {
            byte[] bytLine = Encoding.UTF8.GetBytes(line + "\r\n");
            objStream.Write(bytLine, 0, bytLine.Length);
        }

        private string ReadLine()
        {
            MemoryStream objLine = new MemoryStream();
            while (true)
            {
                if (intBufferPos >= intBufferLen && !Fill()) return null;
                byte bytValue = bytBuffer[intBufferPos++];
                if (bytValue == '\n') break;
                objLine.WriteByte(bytValue);
            }
            byte[] bytLine = objLine.ToArray();
            int intLength = bytLine.Length > 0 && bytLine[bytLine.Length - 1] == '\r' ? bytLine.Length - 1 : bytLine.Length;
            return Encoding.UTF8.GetString(bytLine, 0, intLength);
        }

        private byte[] ReadBytes(int count)
        {
            byte[] bytResult = new byte[count];
            int intDone = 0;
            while (intDone < count)
            {
                if (intBufferPos >= intBufferLen && !Fill()) throw new IOException("Connection closed");
                int intTake = Math.Min(count - intDone, intBufferLen - intBufferPos);
                Array.Copy(bytBuffer, intBufferPos, bytResult, intDone, intTake);
                intBufferPos += intTake;
                intDone += intTake;
            }
            return bytResult;
        }

        /// <summary>Reads the next block from the socket and reports it through ConnectionRead.</summary>
        private bool Fill()
        {
            int intRead = objStream.Read(bytBuffer, 0, bytBuffer.Length);
            if (intRead <= 0) return false;
            intBufferPos = 0;
            intBufferLen = intRead;
            byte[] bytCopy = new byte[intRead];
            Array.Copy(bytBuffer, bytCopy, intRead);
            try { objServer.OnConnectionRead(new ConnectionDataEventArgs(objConnection, new MemoryStream(bytCopy, false))); }
            catch (Exception ex) { objServer.OnServerError(ex); }
            return true;
        }

        #endregion
    }
}
