Option Compare Text
Imports System.Threading
Imports CleverComponents.InetSuite
Imports System.IO

''' <summary>
''' Adapts an Imap4Server to the station. It caps open connections in total and per peer IP, runs
''' source and lockout checks before login, records each LOGIN/AUTHENTICATE outcome once the reply is sent, and
''' keeps per-connection state in Connection.Data.
''' </summary>
Public Class MailIMAPMain

	Private Const StatusUpdatePeriod As Integer = 5  'how often to send update to console'

	''' <summary>
	''' Per-connection state kept in Connection.Data. OnConnectionAccepted creates it, or
	''' OnConnectionRead or OnAuthenticate creates it if none is attached yet.
	''' </summary>
	Private Class ConnectionData
		Public Property RemoteHost As String
		Public Property ProxyTestComplete As Boolean
		Public ActiveConnectionCounted As Boolean       ' Lock under _activeConnectionCountLock
		''' <summary>
		''' Set by OnConnectionClosed, so an accept handler that runs after the close on another
		''' thread sees it and reserves no slot.
		''' </summary>
		Public ConnectionClosed As Boolean              ' Lock under _activeConnectionCountLock
		''' <summary>
		''' Filled by OnAuthenticate only when a login passes its own checks, then read and cleared
		''' by OnResponseSent for the LOGIN or AUTHENTICATE reply.
		''' </summary>
		Public Property PendingAuthUser As String = ""  ' Tracks which user attempted to login ' Lock under MailAccessControl._loginTrackingLock
	End Class

	Private _lastStatusUpdate As DateTime
	Dim _processTimer As System.Threading.Timer = Nothing
	Dim _running As Boolean
	Private _timerCallbackBusy As Boolean

	''' <summary>
	''' Handlers are attached with AddHandler in New and removed in StopImap, not through Handles
	''' clauses.
	''' </summary>
	Private WithEvents _imapServer As Imap4Server
	Private _mailboxHandler As MailboxHandler

	''' <summary>
	''' The total cap is tested before the per-source cap, so at 50 open connections every new one
	''' is refused whatever its source.
	''' </summary>
	Const MaxImapConnectionsTotal As Integer = 50
	Const MaxImapConnectionsPerSource As Integer = 30
	Private ReadOnly _activeConnectionCountLock As New Object
	Private _activeConnectionCountTotal As Integer
	''' <summary>
	''' Keyed by the peer IP text. OnConnectionClosed removes an entry when its count would reach
	''' zero, so only sources with open counted connections appear.
	''' </summary>
	Private ReadOnly _activeConnectionsBySource As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

	Public Sub StartImap()
		If _running = False Then
			' Backdated by StatusUpdatePeriod minutes, so the last update already looks a full
			' period old.
			_lastStatusUpdate = DateTime.Now.AddMinutes(-StatusUpdatePeriod)
			EmailLog("Starting IMAP server.  Listening on " & strSmtpIPAddress & " IP.  Port " & intImapPort.ToString(), False)
			_imapServer.Start()
			_running = True
		End If
	End Sub

	'stops IMAP server

	Public Sub StopImap()
		' A no-op unless StartImap ran, so repeated calls are harmless.
		If _running = False Then
			Return
		End If

		' Handlers are detached before Stop, so connections closed during shutdown do not reach
		' OnConnectionClosed and their counters are not decremented.
		RemoveHandler _imapServer.ConnectionAccepted, AddressOf OnConnectionAccepted
		RemoveHandler _imapServer.ConnectionClosed, AddressOf OnConnectionClosed
		RemoveHandler _imapServer.CommandReceived, AddressOf OnCommandReceived
		RemoveHandler _imapServer.ResponseSent, AddressOf OnResponseSent
		RemoveHandler _imapServer.Authenticate, AddressOf OnAuthenticate
		RemoveHandler _imapServer.ConnectionRead, AddressOf OnConnectionRead
		RemoveHandler _imapServer.ServerError, AddressOf OnServerError
		If Not IsNothing(_mailboxHandler) Then
			_mailboxHandler.CleanEventHandlers()
		End If
		_imapServer.Stop()
		If (Not Nothing Is TryCast(_imapServer, IDisposable)) Then
			DirectCast(_imapServer, IDisposable).Dispose()
		End If

		' Disposal errors are swallowed so that shutdown still reaches _running = False.
		If _processTimer IsNot Nothing Then
			Try
				_processTimer.Dispose()
			Catch
			End Try
			_processTimer = Nothing
		End If
		_running = False
	End Sub
	Private Sub OnServerError(sender As Object, e As CleverComponents.InetSuite.ServerErrorEventArgs)
		ImapTrace("IMAP server error: " & e.Exception.Message)


	End Sub
	''' <summary>
	''' Attaches state, then reserves a slot under the lock or refuses the connection. A refused
	''' connection keeps ActiveConnectionCounted False, so its close never decrements the counters.
	''' </summary>
	Private Sub OnConnectionAccepted(sender As Object, e As ConnectionAcceptedEventArgs)

		Dim remoteHost As String = e.Connection.PeerIP.ToString()
		Dim st As New ConnectionData With {
				.RemoteHost = remoteHost
		}

		' Attached before the lock so OnConnectionClosed can find the state even if it runs first.
		e.Connection.Data = st

		Dim reserved As Boolean = False
		Dim staleConnection As Boolean = False
		Dim rejectReason As String = ""
		SyncLock _activeConnectionCountLock
			' True only if OnConnectionClosed already ran for this connection, so nothing is
			' reserved or logged.
			If st.ConnectionClosed Then
				staleConnection = True
			Else
				Dim sourceConnectionCount As Integer = 0
				_activeConnectionsBySource.TryGetValue(remoteHost, sourceConnectionCount)

				If _activeConnectionCountTotal >= MaxImapConnectionsTotal Then
					rejectReason = "maximum of " & MaxImapConnectionsTotal.ToString() & " total active connections reached"
				ElseIf sourceConnectionCount >= MaxImapConnectionsPerSource Then
					rejectReason = "maximum of " & MaxImapConnectionsPerSource.ToString() & " active connections from one source address reached"
				Else
					_activeConnectionCountTotal += 1
					_activeConnectionsBySource(remoteHost) = sourceConnectionCount + 1
					st.ActiveConnectionCounted = True
					reserved = True
				End If
			End If
		End SyncLock

		If staleConnection Then
			Return
		End If

		If Not reserved Then
			EmailLog("IMAP connection from " & remoteHost & " rejected: " & rejectReason & ".", False)
			' Closing raises ConnectionClosed, which leaves the counters alone because nothing was
			' reserved.
			_imapServer.CloseConnection(e.Connection)
			Return
		End If

		EmailLog("IMAP connection accepted through " & e.Connection.IP.ToString & ":" & e.Connection.Port.ToString & " from " & remoteHost, False)

	End Sub

	''' <summary>
	''' Only the first read on a connection passes the ProxyTestComplete check; every later read
	''' returns at once.
	''' </summary>
	Private Sub OnConnectionRead(sender As Object, e As ConnectionDataEventArgs)
		Dim st As ConnectionData
		If Not (e.Connection.Data Is Nothing) Then
			st = CType(e.Connection.Data, ConnectionData)
			If st.ProxyTestComplete Then
				Return
			End If
		Else
			' State created here has ActiveConnectionCounted False, so it never changes the
			' connection counters.
			st = New ConnectionData With {
					.RemoteHost = e.Connection.PeerIP.ToString()
			}
			e.Connection.Data = st
		End If
		st.ProxyTestComplete = True

		' Rewound so CopyTo takes the whole buffer even if something already read it.
		e.Data.Position = 0

		Dim ReadStream As New MemoryStream()
		e.Data.CopyTo(ReadStream)
		ReadStream.Position = 0

		Using sr As StreamReader = New StreamReader(ReadStream)

			Dim UnProcessedMessage As String = sr.ReadToEnd()
		End Using
	End Sub

	''' <summary>
	''' Marks the state closed and releases its slot if one was reserved. Example: a source at 3
	''' drops to 2, and a source at 1 is removed.
	''' </summary>
	Private Sub OnConnectionClosed(sender As Object, e As ConnectionEventArgs)

		If e.Connection.Data IsNot Nothing Then
			Dim st As ConnectionData = CType(e.Connection.Data, ConnectionData)
			SyncLock _activeConnectionCountLock
				st.ConnectionClosed = True
				If st.ActiveConnectionCounted Then
					_activeConnectionCountTotal -= 1
					Dim count As Integer = 0
					If _activeConnectionsBySource.TryGetValue(st.RemoteHost, count) Then
						If count <= 1 Then
							_activeConnectionsBySource.Remove(st.RemoteHost)
						Else
							_activeConnectionsBySource(st.RemoteHost) = count - 1
						End If
					End If
					st.ActiveConnectionCounted = False
				End If
			End SyncLock

			EmailLog("IMAP connection closed " & st.RemoteHost, False)
		End If

	End Sub
	Private Sub OnCommandReceived(sender As Object, e As TcpCommandEventArgs)

		ImapTrace("IMAP Command Received: " & ImapCommandForLog(e.CommandParams.Command()))

	End Sub

	''' <summary>
	''' The whole trimmed, upper-cased string must equal one known verb. Anything else, including
	''' text with arguments such as "FETCH 1", is logged only as a placeholder, so no
	''' client-supplied text reaches the log.
	''' </summary>
	Private Function ImapCommandForLog(strCommand As String) As String

		If String.IsNullOrWhiteSpace(strCommand) Then
			Return "[empty command]"
		End If

		Dim strVerb As String = strCommand.Trim().ToUpperInvariant()
		Select Case strVerb
			Case "APPEND", "AUTHENTICATE", "CAPABILITY", "CHECK", "CLOSE", "COPY", "CREATE", "DELETE", "EXAMINE", "EXPUNGE", "FETCH", "IDLE", "LIST", "LOGIN", "LOGOUT", "LSUB", "NOOP", "RENAME", "SEARCH", "SELECT", "STARTTLS", "STATUS", "STORE", "SUBSCRIBE", "UID", "UNSUBSCRIBE"
				Return strVerb
			Case Else
				Return "[unrecognized command omitted]"
		End Select

	End Function

	''' <summary>
	''' The response text is logged as sent. For LOGIN/AUTHENTICATE, success is read from the connection state
	''' after the server has answered.
	''' </summary>
	Private Sub OnResponseSent(sender As Object, e As TcpResponseEventArgs)
		ImapTrace("IMAP response: " & e.Command & "  >> " & e.Response)

		' Detect failed LOGIN and AUTHENTICATE responses and record the attempt.
		If String.Equals(e.Command, "LOGIN", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(e.Command, "AUTHENTICATE", StringComparison.OrdinalIgnoreCase) Then
			' Connections of other types, or with no state, are not tracked.
			Dim imapConn = TryCast(e.Connection, Imap4CommandConnection)
			If imapConn IsNot Nothing AndAlso imapConn.Data IsNot Nothing Then
				Dim st = CType(imapConn.Data, ConnectionData)
				' Empty when OnAuthenticate refused early over the source address or a lockout, so
				' those refusals are not recorded as failed logins.
				If st.PendingAuthUser <> "" Then
					If imapConn.ConnectionState = Imap4ConnectionState.Authenticated Then
						MailAccessControl.RecordSuccessfulLogin(st.PendingAuthUser, st.RemoteHost)
					Else
						MailAccessControl.RecordFailedLogin(st.PendingAuthUser, st.RemoteHost)
					End If
					' Cleared so that one LOGIN attempt is recorded only once.
					st.PendingAuthUser = ""
				End If
			End If
		End If

	End Sub

	''' <summary>
	''' Normalizes the user name, applies the source check to normal accounts and the lockout check
	''' to every account, then returns the account with its stored password.
	''' </summary>
	Private Sub OnAuthenticate(sender As Object, e As Imap4AuthenticateEventArgs)
		Dim UpCallsign As String = ImapFixUsername(e.UserName.Trim().ToUpper())

		Dim bSpecialLoginAccountRequested As Boolean = MailAccessControl.IsSpecialAccessAllowed(UpCallsign)
		'connections allowed to login as other callsigns only from Winlink Express, not from external users
		Dim st As ConnectionData
		If Not (e.Connection.Data Is Nothing) Then
			st = CType(e.Connection.Data, ConnectionData)
		Else
			st = New ConnectionData With {
				.RemoteHost = e.Connection.PeerIP.ToString()
			}
			e.Connection.Data = st
		End If
		Dim strRemoteHost As String = st.RemoteHost

		' Accounts allowed special access skip the source check but still face the lockout below.
		If Not bSpecialLoginAccountRequested Then
			EmailLog("IMAP connection from " & strRemoteHost & " for " & UpCallsign, False)

			' Enforce source address restrictions only for normal accounts.
			If Not MailAccessControl.IsValidSourceAddress(strRemoteHost) Then
				' Returning before PendingAuthUser is set keeps this refusal out of the
				' failed-login count.
				e.IsAuthorized = False
				e.Handled = True
				EmailLog("IMAP Connection from " & strRemoteHost & " rejected. User " & UpCallsign & " not allowed access from " & strRemoteHost, False)
				Return
			End If
		End If

		' Lockout check - applies to all users including special accounts.
		Dim lockoutMins As Integer = MailAccessControl.GetLockoutMinutesRemaining(UpCallsign, strRemoteHost)
		' Any positive number of remaining minutes refuses the login, even when the password would
		' match.
		If lockoutMins > 0 Then
			e.IsAuthorized = False
			e.Handled = True
			EmailLog("IMAP login for " & UpCallsign & " from " & strRemoteHost & " rejected: too many failed attempts, locked out for " & lockoutMins.ToString() & " more minute(s).", False)
			Return
		End If

		' Track the attempted login so OnResponseSent can record success/failure.
		st.PendingAuthUser = UpCallsign

		' Setting Account and leaving Handled False passes the decision to Imap4Server.
		' OnResponseSent then reads the result back through ConnectionState. A callsign without a
		' stored account gets none, so no password logs it in (EmailPassword gives "---" for it).
		If objLocalDatabase.IsEmailAuthorizedCallsign(UpCallsign) Then
			e.Account = New MailUserAccountItem(UpCallsign, MailAccessControl.EmailPassword(UpCallsign))
			e.Account.Email = UpCallsign
		End If
		e.Handled = False

	End Sub

	Private _disposed As Boolean

	''' <summary>
	''' Releases only the timer and the handler reference. Stopping the server, detaching its events
	''' and disposing it are left to StopImap.
	''' </summary>
	Public Sub Dispose()
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not _disposed Then
			If disposing Then
				If _processTimer IsNot Nothing Then
					Try
						_processTimer.Dispose()
					Catch
					End Try
					_processTimer = Nothing
				End If
				If _mailboxHandler IsNot Nothing Then
					_mailboxHandler = Nothing
				End If
			End If
			_disposed = True
		End If
	End Sub

	''' <summary>
	''' Builds and configures the server and wires its events. StartImap must be called before it
	''' listens.
	''' </summary>
	Public Sub New()
		_imapServer = New CleverComponents.InetSuite.Imap4Server()
		_imapServer.Port = intImapPort
		_imapServer.ServerName = "Winlink IMAP Server hosted by " & strSiteCallsign
		_imapServer.SessionTimeOut = 10 * 60 * 1000      'in milliseconds...i.e., 10 minutes
		_imapServer.UseAuth = CType(0, Imap4AuthMode)
		' Lets user names match accounts regardless of letter case.
		_imapServer.UserAccounts.CaseInsensitive = True

		AddHandler _imapServer.ConnectionAccepted, AddressOf OnConnectionAccepted
		AddHandler _imapServer.ConnectionClosed, AddressOf OnConnectionClosed
		AddHandler _imapServer.CommandReceived, AddressOf OnCommandReceived
		AddHandler _imapServer.ResponseSent, AddressOf OnResponseSent
		AddHandler _imapServer.Authenticate, AddressOf OnAuthenticate
		AddHandler _imapServer.ConnectionRead, AddressOf OnConnectionRead
		AddHandler _imapServer.ServerError, AddressOf OnServerError

		_mailboxHandler = New MailboxHandler
		' Gives the mailbox handler the same server instance. StopImap clears that handler's
		' events before stopping the server.
		_mailboxHandler.Server = _imapServer

	End Sub

End Class
