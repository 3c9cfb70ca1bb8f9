''' <summary>
''' Common part of the SMTP and POP3 listeners: an Ipdaemon on one address and port that keeps one
''' session per connection, as TCPInbound does for TCPConnection. The sessions take one command line
''' per call, so received text is cut into lines, each handed on with its CRLF; a line still open
''' waits in the connection's buffer for the rest. The session's greeting is asked for with the
''' "NewConnection" marker once the daemon reports the connection ready to send. Sessions answer
''' through DataToSend and end their connection through Disconnect.
''' </summary>
Public MustInherit Class MailPort(Of TSession As Class)

#Region "Declarations"

    Private WithEvents objIpdaemon As nsoftware.IPWorks.Ipdaemon
    ''' <summary>
    ''' Sessions and open line buffers by connection ID; both are changed only under
    ''' objSessionsLock. A buffer exists from the greeting on.
    ''' </summary>
    Private ReadOnly dicSessions As New Dictionary(Of String, TSession)
    Private ReadOnly dicLineBuffers As New Dictionary(Of String, String)
    Private ReadOnly objSessionsLock As New Object
    Private ReadOnly strServerName As String
    ''' <summary>
    ''' Text goes to and from the socket one byte per character, so message bytes pass unchanged.
    ''' </summary>
    Private Shared ReadOnly objLatin1 As Encoding = Encoding.GetEncoding(28591)
    ''' <summary>
    ''' A client that sends this much without a line end is disconnected.
    ''' </summary>
    Private Const intMaxOpenLine As Integer = 1048576

#End Region

    Protected MustOverride Function NewSession(strConnectionId As String, strRemoteHost As String) As TSession
    Protected MustOverride Sub SessionDataIn(objSession As TSession, strText As String)
    Protected MustOverride Sub SessionClose(objSession As TSession)

    ''' <summary>
    ''' Listens at once. A listen failure is logged, not thrown, as in TCPInbound; the object then
    ''' accepts nothing.
    ''' </summary>
    Protected Sub New(strName As String, strIPAddress As String, intPort As Integer)
        strServerName = strName
        Try
            objIpdaemon = New nsoftware.IPWorks.Ipdaemon
            objIpdaemon.ConnectionBacklog = 10
            objIpdaemon.Linger = True
            objIpdaemon.LocalHost = strIPAddress
            objIpdaemon.LocalPort = intPort
            objIpdaemon.Listening = True
            EmailLog("Starting " & strName & " server.  Listening on " & strIPAddress & " port " & intPort.ToString, False)
        Catch ex As Exception
            Exception("[" & strName & "Port.New] Unable to listen on " & strIPAddress & ":" & intPort.ToString & " -- " & ex.Message, False)
        End Try
    End Sub

#Region "Public Methods"

    Public Sub DataToSend(strText As String, strConnectionId As String)
        Try
            objIpdaemon.Send(strConnectionId, objLatin1.GetBytes(strText))
        Catch ex As Exception
            Exception("[" & strServerName & "Port.DataToSend] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' The daemon then reports the disconnection, which removes and closes the session.
    ''' </summary>
    Public Sub Disconnect(strConnectionId As String)
        Try
            objIpdaemon.Disconnect(strConnectionId)
        Catch ex As Exception
            Exception("[" & strServerName & "Port.Disconnect] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stops listening, drops every connection and closes every session. The disposed daemon raises
    ''' no more events, so the sessions are closed here.
    ''' </summary>
    Public Sub Close()
        Dim lstSessions As List(Of TSession)
        Try
            If objIpdaemon IsNot Nothing Then objIpdaemon.Dispose()
        Catch ex As Exception
            Exception("[" & strServerName & "Port.Close] " & ex.Message, False)
        End Try
        SyncLock objSessionsLock
            lstSessions = New List(Of TSession)(dicSessions.Values)
            dicSessions.Clear()
            dicLineBuffers.Clear()
        End SyncLock
        For Each objSession As TSession In lstSessions
            CloseSession(objSession)
        Next
        EmailLog("Stopped " & strServerName & " server", False)
    End Sub

#End Region

#Region "Daemon Events"

    ''' <summary>
    ''' The [SMTP POP] IP Restriction is applied before any session exists; a restriction that
    ''' cannot be checked refuses the connection.
    ''' </summary>
    Private Sub OnConnectionRequest(s As Object, e As nsoftware.IPWorks.IpdaemonConnectionRequestEventArgs) Handles objIpdaemon.OnConnectionRequest
        Try
            e.Accept = IsValidEmailIP(e.Address)
        Catch
            e.Accept = False
        End Try
        If Not e.Accept Then EmailLog(strServerName & " connection from " & e.Address & " refused by the IP restriction", False)
    End Sub

    Private Sub OnConnected(s As Object, e As nsoftware.IPWorks.IpdaemonConnectedEventArgs) Handles objIpdaemon.OnConnected
        If e.StatusCode <> 0 Then
            Exception("[" & strServerName & "Port.OnConnected] " & e.StatusCode.ToString & " " & e.Description, False)
            Return
        End If
        Dim objConnection = objIpdaemon.Connections(e.ConnectionId)
        If objConnection Is Nothing Then Return
        Try
            Dim objSession As TSession = NewSession(e.ConnectionId, objConnection.RemoteHost)
            SyncLock objSessionsLock
                dicSessions(e.ConnectionId) = objSession
            End SyncLock
        Catch ex As Exception
            Exception("[" & strServerName & "Port.OnConnected] " & ex.Message, False)
            Disconnect(e.ConnectionId)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is sent before this event. The greeting is asked for once per connection, the first
    ''' time the connection is ready.
    ''' </summary>
    Private Sub OnReadyToSend(s As Object, e As nsoftware.IPWorks.IpdaemonReadyToSendEventArgs) Handles objIpdaemon.OnReadyToSend
        Dim objSession As TSession = Nothing
        SyncLock objSessionsLock
            If dicLineBuffers.ContainsKey(e.ConnectionId) OrElse Not dicSessions.TryGetValue(e.ConnectionId, objSession) Then Return
            dicLineBuffers(e.ConnectionId) = ""
        End SyncLock
        RunSession(objSession, "NewConnection")
    End Sub

    Private Sub OnDataIn(s As Object, e As nsoftware.IPWorks.IpdaemonDataInEventArgs) Handles objIpdaemon.OnDataIn
        Dim objSession As TSession = Nothing
        Dim lstLines As New List(Of String)
        Dim strBuffer As String = ""
        Dim intEnd As Integer

        SyncLock objSessionsLock
            If Not dicSessions.TryGetValue(e.ConnectionId, objSession) Then Return
            dicLineBuffers.TryGetValue(e.ConnectionId, strBuffer)
            strBuffer &= objLatin1.GetString(e.TextB)
            intEnd = strBuffer.IndexOf(vbCrLf)
            While intEnd >= 0
                lstLines.Add(strBuffer.Substring(0, intEnd + 2))
                strBuffer = strBuffer.Substring(intEnd + 2)
                intEnd = strBuffer.IndexOf(vbCrLf)
            End While
            dicLineBuffers(e.ConnectionId) = strBuffer
        End SyncLock

        ' The session runs outside the lock, because its reply can end the connection.
        For Each strLine As String In lstLines
            RunSession(objSession, strLine)
        Next
        If strBuffer.Length > intMaxOpenLine Then Disconnect(e.ConnectionId)
    End Sub

    Private Sub OnDisconnected(s As Object, e As nsoftware.IPWorks.IpdaemonDisconnectedEventArgs) Handles objIpdaemon.OnDisconnected
        Dim objSession As TSession = Nothing
        SyncLock objSessionsLock
            If Not dicSessions.TryGetValue(e.ConnectionId, objSession) Then Return
            dicSessions.Remove(e.ConnectionId)
            dicLineBuffers.Remove(e.ConnectionId)
        End SyncLock
        CloseSession(objSession)
    End Sub

    Private Sub OnError(s As Object, e As nsoftware.IPWorks.IpdaemonErrorEventArgs) Handles objIpdaemon.OnError
        EmailLog("[" & strServerName & "Port.OnError] " & e.Description, False)
    End Sub

#End Region

#Region "Private Methods"

    Private Sub RunSession(objSession As TSession, strText As String)
        Try
            SessionDataIn(objSession, strText)
        Catch ex As Exception
            Exception("[" & strServerName & "Port.DataIn] " & ex.Message, False)
        End Try
    End Sub

    Private Sub CloseSession(objSession As TSession)
        Try
            SessionClose(objSession)
        Catch ex As Exception
            Exception("[" & strServerName & "Port.CloseSession] " & ex.Message, False)
        End Try
    End Sub

#End Region

End Class
