' Runs an IMAP4 server from the CleverComponents library. The constructor sets the port, server
' name, session timeout and plain-text authentication, wires seven server events to logging and
' authentication handlers, and binds a MailboxHandler to the server. StartImap and StopImap are
' guarded by _running. StopImap detaches the handlers and sets _handlersRemoved, so the next
' StartImap reattaches them and creates a fresh MailboxHandler before starting. OnConnectionRead
' stores a ConnectionData object on each connection, and its RemoteHost is later used for the
' close log and for the source-address check in OnAuthenticate.
Imports System.IO
Imports System.Threading
Imports CleverComponents.InetSuite
Public Class MailIMAPMain

    ''' <summary>
    ''' Per-connection state kept in Connection.Data; it exists only after the first read on that
    ''' connection, so every handler that reads it must allow for Nothing.
    ''' </summary>
    Private Class ConnectionData
        Public Property RemoteHost() As String
            Get
                Return m_RemoteHost
            End Get
            Set
                m_RemoteHost = Value
            End Set
        End Property
        Private m_RemoteHost As String

        Public Property ProxyTestComplete() As Boolean
            Get
                Return m_ProxyTestComplete
            End Get
            Set
                m_ProxyTestComplete = Value
            End Set
        End Property
        Private m_ProxyTestComplete As Boolean
    End Class

    Private Const StatusUpdatePeriod As Integer = 5

    Private _lastStatusUpdate As Date
    Private _processTimer As System.Threading.Timer = Nothing
    Private _running As Boolean

    Private WithEvents _imapServer As New Imap4Server
    Private _mailboxHandler As MailboxHandler

    Private _timerCallbackBusy As Boolean
    Private _disposed As Boolean
    ''' <summary>
    ''' Set by StopImap and cleared by StartImap once the handlers are attached again, so each start
    ''' after a stop subscribes exactly once.
    ''' </summary>
    Private _handlersRemoved As Boolean

    Sub New()

        With _imapServer
            .Port = intImapPort
            .ServerName = "Winlink IMAP Server hosted by " + strSiteCallsign
            ' 10 * 60 * 1000 = 600000, ten minutes written in milliseconds.
            .SessionTimeOut = 10 * 60 * 1000
            .UseAuth = Imap4AuthMode.PlainText
            .UserAccounts.CaseInsensitive = True
        End With

        AddHandler _imapServer.ConnectionAccepted, AddressOf OnConnectionAccepted
        AddHandler _imapServer.ConnectionClosed, AddressOf OnConnectionClosed
        AddHandler _imapServer.CommandReceived, AddressOf OnCommandReceived
        AddHandler _imapServer.ResponseSent, AddressOf OnResponseSent
        AddHandler _imapServer.Authenticate, AddressOf OnAuthenticate
        AddHandler _imapServer.ConnectionRead, AddressOf OnConnectionRead
        AddHandler _imapServer.ServerError, AddressOf OnServerError

        _mailboxHandler = New MailboxHandler()
        _mailboxHandler.Server = _imapServer

    End Sub


    Public Sub StartImap()

        ' A second StartImap while running returns before logging or calling Start again.
        If _running Then
            Return
        End If

        ' Sets the last status time StatusUpdatePeriod minutes back, e.g. a start at 10:00 records
        ' 09:55, so the period counts as already elapsed.
        _lastStatusUpdate = Date.Now.AddMinutes(-StatusUpdatePeriod)

        EmailLog("Starting IMAP server.  Listening on " + strSmtpIPAddress + " IP.  Port " + intImapPort.ToString, False)

        ' The constructor attaches the handlers for the first start; this block runs only after
        ' StopImap removed them, and it replaces the MailboxHandler whose handlers StopImap
        ' cleaned.
        If _handlersRemoved Then
            AddHandler _imapServer.ConnectionAccepted, AddressOf OnConnectionAccepted
            AddHandler _imapServer.ConnectionClosed, AddressOf OnConnectionClosed
            AddHandler _imapServer.CommandReceived, AddressOf OnCommandReceived
            AddHandler _imapServer.ResponseSent, AddressOf OnResponseSent
            AddHandler _imapServer.Authenticate, AddressOf OnAuthenticate
            AddHandler _imapServer.ConnectionRead, AddressOf OnConnectionRead
            AddHandler _imapServer.ServerError, AddressOf OnServerError

            _mailboxHandler = New MailboxHandler()
            _mailboxHandler.Server = _imapServer

            _handlersRemoved = False
        End If

        _imapServer.Start()

        ' Set only after Start returns, so if Start throws, _running stays False and StartImap can
        ' be called again.
        _running = True

    End Sub


    Public Sub StopImap()


        If Not _running Then
            Return
        End If

        ' Handlers come off before Stop, so events raised while the server shuts down reach none
        ' of them.
        RemoveHandler _imapServer.ConnectionAccepted, AddressOf OnConnectionAccepted
        RemoveHandler _imapServer.ConnectionClosed, AddressOf OnConnectionClosed
        RemoveHandler _imapServer.CommandReceived, AddressOf OnCommandReceived
        RemoveHandler _imapServer.ResponseSent, AddressOf OnResponseSent
        RemoveHandler _imapServer.Authenticate, AddressOf OnAuthenticate
        RemoveHandler _imapServer.ConnectionRead, AddressOf OnConnectionRead
        RemoveHandler _imapServer.ServerError, AddressOf OnServerError
        _handlersRemoved = True

        If Not IsNothing(_mailboxHandler) Then _mailboxHandler.CleanEventHandlers()

        _imapServer.Stop()

        'clean up the timer

        If _processTimer IsNot Nothing Then
            _processTimer.Dispose()
            _processTimer = Nothing
        End If

        _running = False


    End Sub

    Private Sub OnServerError(sender As Object, e As ServerErrorEventArgs)
        ImapTrace("IMAP server error: " & e.Exception.Message)
    End Sub

    Private Sub OnConnectionAccepted(sender As Object, e As ConnectionAcceptedEventArgs)

        EmailLog("IMAP connection accepted through " & e.Connection.IP.ToString & ":" & e.Connection.Port.ToString & " from " & e.Connection.PeerIP.ToString, False)

    End Sub

    Private Sub OnConnectionRead(sender As Object, e As ConnectionDataEventArgs)
        Dim cData As ConnectionData

        If e.Connection.Data IsNot Nothing Then
            'Recover connection data from last call
            cData = DirectCast(e.Connection.Data, ConnectionData)
            'Test if proxy test was done..
            If cData.ProxyTestComplete Then
                Return
            End If

        Else
            cData = New ConnectionData()
            cData.RemoteHost = e.Connection.PeerIP.ToString()
            'Save current connection data: remote host, test result so far..
            e.Connection.Data = cData

        End If

        ' Marked before the data is copied, so each later read on this connection returns at the
        ' check above.
        cData.ProxyTestComplete = True
        Dim buffer As Stream = New MemoryStream()
        ' Rewinds the received stream so the copy starts from its first byte, whatever position
        ' earlier readers left.
        e.Data.Position = 0
        e.Data.CopyTo(buffer)

        buffer.Position = 0
        Using reader As StreamReader = New StreamReader(buffer)
            reader.ReadToEnd()
        End Using

    End Sub


    Private Sub OnConnectionClosed(sender As Object, e As ConnectionEventArgs)

        ' Data is Nothing when the connection closed before any read, and in that case nothing is
        ' logged.
        If e.Connection.Data IsNot Nothing Then
            Dim cData = CType(e.Connection.Data, ConnectionData)
            EmailLog("IMAP connection closed " & cData.RemoteHost, False)
        End If

    End Sub


    Private Sub OnCommandReceived(sender As Object, e As TcpCommandEventArgs)
        ImapTrace("IMAP Command Received: " & e.CommandParams.RawCommand)
    End Sub

    Private Sub OnResponseSent(sender As Object, e As TcpResponseEventArgs)
        ImapTrace("IMAP response: " & e.Command & "  >> " & e.Response)
    End Sub


    Private Sub OnAuthenticate(sender As Object, e As Imap4AuthenticateEventArgs)
        ' The name is trimmed and uppercased before ImapFixUsername, e.g. ' abc ' becomes 'ABC',
        ' so one form is used for the access checks, the password lookup and the account.
        Dim strUsername As String = ImapFixUsername(e.UserName.Trim.ToUpper)

        ' Users with special access skip the source-address check entirely.
        If Not (MailAccessControl.IsSpecialAccessAllowed(strUsername)) Then

            Dim strRemoteAddress As String

            ' Prefers the host recorded at the first read and falls back to the peer IP when no
            ' read has happened yet.
            If e.Connection.Data IsNot Nothing Then
                Dim cData = CType(e.Connection.Data, ConnectionData)
                strRemoteAddress = cData.RemoteHost
            Else
                strRemoteAddress = e.Connection.PeerIP.ToString()
            End If

            EmailLog("IMAP connection from " & strRemoteAddress & " for " & strUsername, False)

            If Not MailAccessControl.IsValidSourceAddress(strRemoteAddress) Then
                ' A rejected login gets IsAuthorized False with Handled True, and no account is
                ' assigned.
                e.IsAuthorized = False
                e.Handled = True

                EmailLog("IMAP Connection from " & strRemoteAddress & " rejected. User " & strUsername & " not allowed access from " & strRemoteAddress, False)
                Return
            End If

        End If

        e.Account = New MailUserAccountItem(strUsername, MailAccessControl.EmailPassword(strUsername))
        e.Account.Email = strUsername
        ' Unlike the rejection path, Handled stays False, so the server component goes on with the
        ' account and stored password set above.
        e.Handled = False

    End Sub

    ''' <summary>
    ''' Releases all resources used by the <see cref="MailIMAPMain"></see>.
    ''' </summary>
    Public Sub Dispose()
        ' Disposal releases only the timer and the MailboxHandler reference; the server is stopped
        ' and its handlers detached only by StopImap.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Releases the unmanaged resources used by the <see cref="MailIMAPMain"></see> and optionally releases the managed resources.
    ''' </summary>
    ''' <param name="disposing">TRUE to release both managed and unmanaged resources; FALSE to release only unmanaged resources.</param>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated calls return here, so disposal runs once.
        If _disposed Then
            Return
        End If

        If disposing Then
            ' Free managed resources
            If _processTimer IsNot Nothing Then
                _processTimer.Dispose()
                _processTimer = Nothing
            End If

            If _mailboxHandler IsNot Nothing Then

                _mailboxHandler = Nothing
            End If

        End If

        _disposed = True
    End Sub

End Class
