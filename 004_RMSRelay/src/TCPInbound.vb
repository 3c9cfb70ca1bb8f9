Option Compare Text
Imports nsoftware.IPWorks
''' <summary>
''' Owns the listener and lstConnections, which maps each daemon connection ID to its TCPConnection.
''' Daemon events create sessions (OnConnected), route traffic (OnDataIn, OnReadyToSend) and drop
''' sessions (OnDisconnected through RemoveConnectionInstance). PurgeStuckConnections and
''' CloseAllConnections clean up in bulk under the same SyncRoot lock.
''' </summary>
Public Class TCPInbound

    ''' <summary>
    ''' WithEvents binds the Handles clauses below to this instance; Close disposes it.
    ''' </summary>
    Public WithEvents tcpIpdaemon As Ipdaemon
    ''' <summary>
    ''' The Synchronized wrapper makes single calls such as Add, Remove and the indexer thread-safe,
    ''' but enumeration is not, so every loop over it locks SyncRoot. A key may hold Nothing, and
    ''' PurgeStuckConnections removes such entries.
    ''' </summary>
    Private lstConnections As SortedList = SortedList.Synchronized(New SortedList())
    ''' <summary>
    ''' Compared with the number of entries in lstConnections, not with the daemon's own socket
    ''' list. With 50 entries the 51st request is refused.
    ''' </summary>
    Private Const intMaxConnections As Integer = 50 ' Max allowed on a single listener.  Owner may make default higher.
    ''' <summary>
    ''' ConnectionCountFromIP enforces this limit: an address that already has 10 entries gets its
    ''' 11th request refused.
    ''' </summary>
    Private Const intMaxConnectionsPerIP As Integer = 10 ' Number of incoming connections allowed from a single IP Address
    ''' <summary>
    ''' A listen failure is logged, not thrown, so the object is still created. EnableConnections
    ''' can set Listening again later.
    ''' </summary>
    Public Sub New()
        ' strIPaction is a shared breadcrumb that OnError includes in its log lines; each step
        ' sets it and clears it afterwards.
        strIPaction = "New -- Allocate"
        Try
            tcpIpdaemon = New Ipdaemon
            tcpIpdaemon.ConnectionBacklog = 20
            tcpIpdaemon.Linger = True ' Does not discard un-sent data in queue upon disconnect
            ' strIncomingConnectionIP and intIncomingConnectionPort must already be set before New
            ' runs.
            tcpIpdaemon.LocalHost = strIncomingConnectionIP
            tcpIpdaemon.LocalPort = intIncomingConnectionPort
            ' Listening is set last so the backlog, linger and address settings are in place
            ' before the socket binds.
            tcpIpdaemon.Listening = True ' Start listening immediately
        Catch
            ' Err.Description is the message from the exception caught here.
            Exception("[TCPinbound.New] Exception trying to listen on port " & strIncomingConnectionIP & ":" & intIncomingConnectionPort.ToString & " -- " & Err.Description, False)
        End Try
        strIPaction = ""
    End Sub
    ''' <summary>
    ''' Setting e.Accept to False refuses the socket, so OnConnected never creates a TCPConnection
    ''' for it.
    ''' </summary>
    Private Sub OnConnectionRequest(ByVal s As Object, ByVal e As IpdaemonConnectionRequestEventArgs) _
        Handles tcpIpdaemon.OnConnectionRequest
        ' Events are signaled on the same thread that is doing the handling in Dispatch, 
        ' So, there can be no race condition here.  ReadyToSend of a connection (the thread from Dispatch processing
        ' a send) won't come in here inbetween our reading the connection count and
        ' adding the new connection.  This is unlike, say, TcpListener, which runs a separate thread
        ' to accept connects.
        If lstConnections.Count >= intMaxConnections Then
            ' The overall cap is checked first, and Return skips the per-address scan.
            e.Accept = False
            Return
        End If
        ' An address with 9 entries is accepted and becomes 10; the next request from that address
        ' is refused.
        If ConnectionCountFromIP(e.Address) >= intMaxConnectionsPerIP Then e.Accept = False
    End Sub
    ''' <summary>
    ''' Counts the entries whose RemoteHost equals strIP. Under Option Compare Text the = comparison
    ''' ignores case. The whole loop holds SyncRoot because enumeration is not covered by the
    ''' Synchronized wrapper.
    ''' </summary>
    Private Function ConnectionCountFromIP(ByVal strIP As String) As Integer
        Dim intCount As Integer = 0
        SyncLock lstConnections.SyncRoot ' FindByAddress
            For Each objPart As TCPConnection In lstConnections.Values
                ' Entries with a Nothing value are skipped and not counted.
                If Not objPart Is Nothing Then
                    If objPart.RemoteHost = strIP Then intCount += 1
                End If
            Next
        End SyncLock
        Return intCount
    End Function
    ''' <summary>
    ''' Runs once a socket has been accepted. A non-zero status means the accept failed: it is
    ''' logged and no session is added.
    ''' </summary>
    Private Sub OnConnected(ByVal s As Object, ByVal e As IpdaemonConnectedEventArgs) Handles tcpIpdaemon.OnConnected
        Dim objRemainder As TCPConnection
        Dim lvItem As ListViewItem
        Dim strIP As String

        DebugLog("TCPInbound connection received.  Status = " & e.StatusCode.ToString)

        If e.StatusCode <> 0 Then ' Oops.
            DebugLog("[TCPInbound.OnConnected] " & e.StatusCode.ToString & " " & e.Description)
            Exception("[TCPInbound.OnConnected] " & e.StatusCode.ToString & " " & e.Description, False)
            Exception("[TCPInbound.OnConnected] Remote host " & tcpIpdaemon.Connections(e.ConnectionId).RemoteHost, False)
            Return
        End If

        ' The breadcrumb brackets the RemoteHost lookup so an error raised here is identified in
        ' OnError's log.
        strIPaction = "OnConnected -- Get remote host"
        strIP = tcpIpdaemon.Connections(e.ConnectionId).RemoteHost ' 2009-10-11
        strIPaction = ""

        ' The logged count does not include this connection, because it is added at the end; the
        ' first connection logs 0.
        UserSessionLog("Received incoming connection " & e.ConnectionId & " from " & strIP & _
            " Current connection count = " & lstConnections.Count.ToString)

        RoutingLog("---  " & strSiteCallsign & " received incoming connection " & e.ConnectionId & " from " & strIP & _
            " Current connection count = " & lstConnections.Count.ToString & "  ---", False)

        ' Create listview item for Star user
        lvItem = New ListViewItem
        ' The item is queued instead of being added to a ListView here. Tag holds the connection
        ' ID, and the delete queue later receives the same ID string.
        lvItem.Text = "<Pending>" ' Will be updated at login
        lvItem.Tag = e.ConnectionId
        queAddToConnectionsDisplay.Enqueue(lvItem)

        Try
            ' A leftover entry with the same ID is closed and removed first; otherwise the Add
            ' below would throw on the duplicate key.
            If lstConnections.ContainsKey(e.ConnectionId) Then
                ' Ensure old connection terminated.  Though this implies an "infinite" connection ID pool.
                RemoveConnectionInstance(e.ConnectionId, "Remove old connection with same ID")
                RoutingLog("[OnConnected] Remove old connection with same ID: " & e.ConnectionId, False)
            End If
            ' The new session gets Me as its owner, along with its ID and remote address.
            objRemainder = New TCPConnection(Me, e.ConnectionId, strIP)
            ' If the constructor or Add throws, the Catch logs it and no entry exists for this ID.
            lstConnections.Add(e.ConnectionId, objRemainder) ' Do it last because open may fire connection removal events
        Catch excon As Exception
            Exception("TCPInbound new connection old check exception = " & excon.Message, False)
        End Try
    End Sub
    ''' <summary>
    ''' Only a change of state is logged and applied, so repeated calls with the same value do
    ''' nothing.
    ''' </summary>
    Public Sub EnableConnections(ByVal blnAllowConnections As Boolean)
        If tcpIpdaemon.Listening <> blnAllowConnections Then
            If blnAllowConnections Then
                RoutingLog("Enable accepting new connections from Trimode", False)
            Else
                RoutingLog("Disable accepting new connections from Trimode", False)
            End If
            Try
                tcpIpdaemon.Listening = blnAllowConnections
            Catch
                Exception("[TCPInbound.EnableConnections] " & Err.Description, False)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reports the number of tracked sessions in lstConnections, or 0 if reading the count fails.
    ''' </summary>
    Public ReadOnly Property Connections() As Integer
        Get
            Try
                Return lstConnections.Count
            Catch
                Exception("[TCPInbound.Connections] Error getting connection count: " & Err.Description, False)
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The limits are intMaxIdleTime and intMaxConnectionTime, in minutes. With an idle limit of
    ''' 30, a session whose last I/O was 31 minutes ago is purged.
    ''' </summary>
    Public Sub PurgeStuckConnections()
        ' Close and remove connections that have been idle too long, or the entire connection too long.
        SyncLock lstConnections.SyncRoot ' Don't let OnConnected add a connection until we're through here.
            ' Holding SyncRoot for the whole sweep blocks the synchronized Add in OnConnected
            ' until it finishes.
            Try
                Dim tmlist As New List(Of String)
                Dim keysCopy As New List(Of String)
                ' Make a copy of the keys collection.  Otherwise, as we close and remove a connection, the collection changes and
                ' it can error on enumerate.
                For Each strKey As String In lstConnections.Keys
                    keysCopy.Add(strKey)
                Next

                For Each strKey As String In keysCopy
                    Dim objRemainder As TCPConnection = DirectCast(lstConnections(strKey), TCPConnection)
                    If Not objRemainder Is Nothing Then
                        ' Either test is enough. With intMaxConnectionTime at 120, a session that
                        ' started 125 minutes ago is purged even if its last I/O was one minute
                        ' ago.
                        If objRemainder.dttLastIO < Now.AddMinutes(0 - intMaxIdleTime) Or _
                            objRemainder.dttStart < Now.AddMinutes(0 - intMaxConnectionTime) Then
                            ' Disconnect does nothing if the daemon no longer has the socket or it
                            ' is not connected.
                            Disconnect(objRemainder.strConnectionId) ' If it's TCP disconnect.  Senders still send.
                            objRemainder.Close("PurgeStuckConnections")
                            ' Removal waits until after the loop, so keysCopy and the map stay
                            ' consistent while closing.
                            tmlist.Add(strKey)
                            queDeleteFromConnectionsDisplay.Enqueue(strKey)
                            RoutingLog("Terminate stuck session " & strKey, False)
                            DebugLog("PurgeStuckConnections: Terminate stuck session " & strKey)
                        End If
                    Else ' Item with that key exists, yet has no value.  Remove it from the list.
                        ' A key with no session value has nothing to close, so it is only dropped
                        ' from the list and the display.
                        tmlist.Add(strKey)
                        queDeleteFromConnectionsDisplay.Enqueue(strKey)
                        RoutingLog("Terminate stuck session " & strKey, False)
                        DebugLog("PurgeStuckConnections: Terminate stuck session " & strKey)
                    End If
                Next

                ' Close before we remove in case Close needs lstConnections for lookups.
                For Each strRemove As String In tmlist ' Remove the closed TCPConnection objects from the list.
                    Try
                        ' SortedList.Remove does nothing for a key that is already gone.
                        lstConnections.Remove(strRemove)
                    Catch
                        Exception("PurgeStuckConnections exception removing from lstConnections: " & Err.Description, False)
                    End Try
                Next
            Catch exbyc As Exception
                Exception("PurgeStuckConnections exception: " & exbyc.Message, False)
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Passes the daemon's ready-to-send signal to the session. The SortedList indexer returns
    ''' Nothing for an unknown ID, so signals for removed sessions are ignored.
    ''' </summary>
    Private Sub OnReadyToSend(ByVal s As Object, ByVal e As IpdaemonReadyToSendEventArgs) Handles tcpIpdaemon.OnReadyToSend
        DebugLog("TCPInbound: OnReadyToSend")
        Dim objRemainder As TCPConnection
        objRemainder = lstConnections(e.ConnectionId)
        If Not objRemainder Is Nothing Then
            objRemainder.ReadyToSend()
        End If
    End Sub
    ''' <summary>
    ''' Only non-empty payloads for a known session reach DataInFromUser.
    ''' </summary>
    Private Sub OnDataIn(ByVal s As Object, ByVal e As IpdaemonDataInEventArgs) Handles tcpIpdaemon.OnDataIn
        ' Data received from user -- send to AGW remainder.
        Dim objRemainder As TCPConnection
        objRemainder = lstConnections(e.ConnectionId)
        If Not objRemainder Is Nothing Then
            If Not e Is Nothing Then
                If e.TextB IsNot Nothing Then
                    If e.TextB.Length > 0 Then
                        strIPaction = "OnDataIn -- receive data.  Length = " & e.TextB.Length
                        objRemainder.DataInFromUser(e.TextB)
                        strIPaction = ""
                    End If
                End If
            End If
        End If
        strIPaction = ""
    End Sub

    ''' <summary>
    ''' Fires for both remote and local closes. RemoveConnectionInstance tolerates IDs that are
    ''' already removed.
    ''' </summary>
    Private Sub OnDisconnected(ByVal s As Object, ByVal e As IpdaemonDisconnectedEventArgs) Handles tcpIpdaemon.OnDisconnected
        UserSessionLog("Disconnection of " & e.ConnectionId)
        DebugLog("Disconnection of " & e.ConnectionId)
        RemoveConnectionInstance(e.ConnectionId, "TCP disconnect")
    End Sub
    ''' <summary>
    ''' Every error goes to the debug log with the breadcrumb. Forcibly-closed errors and the other
    ''' matched text are kept out of the user session log.
    ''' </summary>
    Private Sub OnError(ByVal s As Object, ByVal e As IpdaemonErrorEventArgs) Handles tcpIpdaemon.OnError
        ' Will log error 14219 -- An existing connection was forcibly closed by the remote host.
        Dim strError As String = e.Description
        DebugLog("[TCPInbound.OnError] " & strError & " Last action = " & strIPaction)
        If Not strError.Contains("An existing connection was forcibly closed") And _
           Not strError.Contains("11404313") Then UserSessionLog("[TCPInbound.OnError] " & strError & " Last action = " & strIPaction)
    End Sub
    ''' <summary>
    ''' Checks that the socket exists and is connected before disconnecting, and swallows exceptions
    ''' so callers' cleanup loops keep going.
    ''' </summary>
    Public Sub Disconnect(strconnectionID As String)
        If tcpIpdaemon IsNot Nothing Then
            If tcpIpdaemon.Connections(strconnectionID) IsNot Nothing Then
                If tcpIpdaemon.Connections(strconnectionID).Connected Then
                    strIPaction = "OnDisconnectTimer.Disconnect"
                    Try
                        tcpIpdaemon.Disconnect(strconnectionID) ' Disconnect from remote user
                    Catch
                    End Try
                    strIPaction = ""
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Closes every session while holding the lock, then empties the map in one step.
    ''' </summary>
    Public Sub CloseAllConnections(ByVal strCloseCaller As String)
        ' Disconnect the inbound TCP sessions, marking the sessions for session reset.
        SyncLock lstConnections.SyncRoot
            Try
                If lstConnections.Count > 0 Then
                    Dim keysCopy As New List(Of String)
                    ' Make a copy of the keys collection.  Otherwise, as we close and remove a connection, the collection changes and
                    ' it can error on enumerate
                    For Each strKey As String In lstConnections.Keys
                        keysCopy.Add(strKey)
                    Next
                    For Each strKey As String In keysCopy
                        Dim objRemainder As TCPConnection = DirectCast(lstConnections(strKey), TCPConnection)
                        If Not objRemainder Is Nothing Then
                            Disconnect(objRemainder.strConnectionId) ' If still connected to TCP
                            objRemainder.Close(strCloseCaller)
                            RoutingLog("CloseAllConnections - Close TCP connection " & objRemainder.strConnectionId, False)
                        End If
                    Next
                    ' Clear also drops entries whose value was Nothing and were therefore skipped
                    ' in the loop.
                    lstConnections.Clear()
                End If
            Catch exRemove As Exception
                Exception("[TCPInbound.CloseAllConnections] " & Err.Description, False)
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Sessions are closed first, while the daemon can still disconnect their sockets, and only
    ''' then is the daemon disposed.
    ''' </summary>
    Public Sub Close(ByVal strCloseCaller As String)
        strIPaction = "Close"
        CloseAllConnections(strCloseCaller)
        Try
            If tcpIpdaemon IsNot Nothing Then tcpIpdaemon.Dispose()
        Catch ex As Exception
        End Try
        strIPaction = ""
    End Sub
    ''' <summary>
    ''' Removes the entry under the lock and closes it afterwards. When Close calls back into this
    ''' method with the same ID, the key is already gone and nothing happens twice. The display
    ''' deletion is queued whether or not the ID was found.
    ''' </summary>
    Public Sub RemoveConnectionInstance(ByVal strConnectionId As String, ByVal strReason As String)
        Try
            DebugLog("RemoveConnectionInstance called by " & strReason)
            UserSessionLog("RemoveConnectionInstance called by " & strReason)
            RoutingLog("Removing connection " & strConnectionId & " : " & strReason, False)

            Dim objRemainder As TCPConnection = Nothing
            SyncLock lstConnections.SyncRoot
                If lstConnections.ContainsKey(strConnectionId) Then
                    objRemainder = lstConnections(strConnectionId)
                    lstConnections.Remove(strConnectionId) ' Do this first because close fires this same method
                End If
                ' Else OnConnected failed to add, thus removing did not need to remove.
            End SyncLock
            ' Close runs after the lock is released, so the lock is not held while the session
            ' shuts down.
            If Not objRemainder Is Nothing Then
                objRemainder.Close("RemoveConnectionInstance: " & strReason)
                RoutingLog("Remove connection " & strConnectionId, False)
            End If
            queDeleteFromConnectionsDisplay.Enqueue(strConnectionId)
        Catch
            Exception("[RemoveConnectionInstance] " & Err.Description, False)
        End Try
    End Sub
End Class
