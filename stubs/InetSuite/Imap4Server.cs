// Replacement for the IMAP server component library, written for this project: an IMAP4rev1
// server (RFC 3501) that listens on a TCP port and asks its event handlers for accounts,
// mailboxes, messages and message texts.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace CleverComponents.InetSuite
{
    public class Imap4Server : IDisposable
    {
        private TcpListener objListener;
        private volatile bool blnActive;
        private Thread thrAccept;
        private readonly List<Imap4Session> lstSessions = new List<Imap4Session>();
        private readonly object objSessionLock = new object();

        /// <summary>Held while a session loads a mailbox and hands out UIDs, so two sessions never give out the same UID.</summary>
        internal readonly object objMailBoxLock = new object();

        /// <summary>The TCP port listened on (all local addresses).</summary>
        public int Port { get; set; } = 143;
        /// <summary>Shown in the greeting.</summary>
        public string ServerName { get; set; } = "IMAP4rev1 server";
        /// <summary>Milliseconds a session may stay idle before it is closed; 0 = never.</summary>
        public int SessionTimeOut { get; set; }
        public Imap4AuthMode UseAuth { get; set; } = Imap4AuthMode.PlainText;
        public MailUserAccountList UserAccounts { get; } = new MailUserAccountList();

        public event EventHandler<ConnectionAcceptedEventArgs> ConnectionAccepted;
        public event EventHandler<ConnectionEventArgs> ConnectionClosed;
        public event EventHandler<ConnectionDataEventArgs> ConnectionRead;
        public event EventHandler<TcpCommandEventArgs> CommandReceived;
        public event EventHandler<TcpResponseEventArgs> ResponseSent;
        public event EventHandler<ServerErrorEventArgs> ServerError;
        public event EventHandler<Imap4AuthenticateEventArgs> Authenticate;
        public event EventHandler<Imap4GetMailBoxesEventArgs> GetMailBoxes;
        public event EventHandler<Imap4UpdateMailBoxEventArgs> UpdateMailBox;
        public event EventHandler<Imap4MailBoxEventArgs> CreateMailBox;
        public event EventHandler<Imap4MailBoxEventArgs> DeleteMailBox;
        public event EventHandler<Imap4RenameMailBoxEventArgs> RenameMailBox;
        public event EventHandler<Imap4MessagesEventArgs> GetMessages;
        public event EventHandler<Imap4MessagesEventArgs> UpdateMessages;
        public event EventHandler<Imap4MessageEventArgs> DeleteMessage;
        public event EventHandler<Imap4GetMessageSourceEventArgs> GetMessageSource;
        public event EventHandler<Imap4AppendMessageEventArgs> AppendMessage;
        public event EventHandler<Imap4SearchMessageEventArgs> SearchMessage;

        public void Start()
        {
            if (blnActive) return;
            objListener = new TcpListener(IPAddress.Any, Port);
            objListener.Start();
            blnActive = true;
            thrAccept = new Thread(AcceptLoop) { IsBackground = true, Name = "Imap4Server accept" };
            thrAccept.Start();
        }

        /// <summary>Stops listening and closes every open session.</summary>
        public void Stop()
        {
            if (!blnActive) return;
            blnActive = false;
            objListener.Stop();
            thrAccept.Join(5000);
            List<Imap4Session> lstOpen;
            lock (objSessionLock)
            {
                lstOpen = new List<Imap4Session>(lstSessions);
            }
            foreach (Imap4Session objSession in lstOpen)
            {
                objSession.Close();
            }
            foreach (Imap4Session objSession in lstOpen)
            {
                objSession.Join(5000);
            }
        }

        /// <summary>Ends one session; its ConnectionClosed event follows.</summary>
        public void CloseConnection(TcpServerConnection connection)
        {
            Imap4CommandConnection objConnection = connection as Imap4CommandConnection;
            if (objConnection != null) objConnection.Session.Close();
        }

        public void Dispose()
        {
            Stop();
        }

        private void AcceptLoop()
        {
            while (blnActive)
            {
                try
                {
                    Socket objSocket = objListener.AcceptSocket();
                    Imap4Session objSession = new Imap4Session(this, objSocket);
                    lock (objSessionLock)
                    {
                        lstSessions.Add(objSession);
                    }
                    objSession.Start();
                }
                catch (Exception ex)
                {
                    if (!blnActive) return;
                    OnServerError(ex);
                }
            }
        }

        internal void RemoveSession(Imap4Session session)
        {
            lock (objSessionLock)
            {
                lstSessions.Remove(session);
            }
        }

        internal void OnServerError(Exception ex)
        {
            try { ServerError?.Invoke(this, new ServerErrorEventArgs(ex)); }
            catch { }
        }

        internal void OnConnectionAccepted(ConnectionAcceptedEventArgs e) { ConnectionAccepted?.Invoke(this, e); }
        internal void OnConnectionClosed(ConnectionEventArgs e) { ConnectionClosed?.Invoke(this, e); }
        internal void OnConnectionRead(ConnectionDataEventArgs e) { ConnectionRead?.Invoke(this, e); }
        internal void OnCommandReceived(TcpCommandEventArgs e) { CommandReceived?.Invoke(this, e); }
        internal void OnResponseSent(TcpResponseEventArgs e) { ResponseSent?.Invoke(this, e); }
        internal void OnAuthenticate(Imap4AuthenticateEventArgs e) { Authenticate?.Invoke(this, e); }
        internal void OnGetMailBoxes(Imap4GetMailBoxesEventArgs e) { GetMailBoxes?.Invoke(this, e); }
        internal void OnUpdateMailBox(Imap4UpdateMailBoxEventArgs e) { UpdateMailBox?.Invoke(this, e); }
        internal void OnCreateMailBox(Imap4MailBoxEventArgs e) { CreateMailBox?.Invoke(this, e); }
        internal void OnDeleteMailBox(Imap4MailBoxEventArgs e) { DeleteMailBox?.Invoke(this, e); }
        internal void OnRenameMailBox(Imap4RenameMailBoxEventArgs e) { RenameMailBox?.Invoke(this, e); }
        internal void OnGetMessages(Imap4MessagesEventArgs e) { GetMessages?.Invoke(this, e); }
        internal void OnUpdateMessages(Imap4MessagesEventArgs e) { UpdateMessages?.Invoke(this, e); }
        internal void OnDeleteMessage(Imap4MessageEventArgs e) { DeleteMessage?.Invoke(this, e); }
        internal void OnGetMessageSource(Imap4GetMessageSourceEventArgs e) { GetMessageSource?.Invoke(this, e); }
        internal void OnAppendMessage(Imap4AppendMessageEventArgs e) { AppendMessage?.Invoke(this, e); }
        internal void OnSearchMessage(Imap4SearchMessageEventArgs e) { SearchMessage?.Invoke(this, e); }
    }
}
