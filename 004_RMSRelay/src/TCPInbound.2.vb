''' <summary>
''' Accepts inbound TCP sessions on the configured local address and port, and tracks each one as a
''' TCPConnection in a synchronized SortedList keyed by connection ID. The Ipdaemon events do the
''' routing: OnConnected creates the entry, OnDataIn and OnReadyToSend pass work to that entry, and
''' OnDisconnected removes it through RemoveConnectionInstance. PurgeStuckConnections,
''' CloseAllConnections and RemoveConnectionInstance all close the TCPConnection and queue its ID on
''' queDeleteFromConnectionsDisplay. The shared strIPaction string is set around library calls so
''' OnError can report what was last attempted.
''' </summary>
Public Class TCPInbound
    Public WithEvents tcpIpdaemon As nsoftware.IPWorks.Ipdaemon

    ''' <summary>
    ''' The wrapper locks each single call, while multi-step scans below also SyncLock on its
    ''' SyncRoot, which is the same lock, so no other synchronized call can interleave with them.
    ''' </summary>
    Private lstConnections As SortedList = SortedList.Synchronized(New SortedList)

    'Listen on port for incoming connections
    Public Sub New()
        ' strIPaction acts as a breadcrumb and is cleared once the step completes, so a non-empty
        ' value seen by OnError names the step that was in progress.
        strIPaction = "New -- Allocate"

        Try
            tcpIpdaemon = New nsoftware.IPWorks.Ipdaemon

            tcpIpdaemon.ConnectionBacklog = 20
            tcpIpdaemon.Linger = True
            tcpIpdaemon.LocalHost = strIncomingConnectionIP
            tcpIpdaemon.LocalPort = intIncomingConnectionPort
            tcpIpdaemon.Listening = True
        Catch
            ' A failure to listen is logged instead of rethrown, so the instance is still
            ' constructed.
            Exception("[TCPinbound.New] Exception trying to listen on port " & strIncomingConnectionIP & ":" & intIncomingConnectionPort.ToString & " -- " & Err.Description, False)
        End Try

        strIPaction = ""
    End Sub

    'Receive incoming TCP connection
    Private Sub OnConnected(s As System.Object, e As nsoftware.IPWorks.IpdaemonConnectedEventArgs) Handles tcpIpdaemon.OnConnected
        Dim objConnection As TCPConnection
        Dim strRemoteHost As String
        Dim objItem As ListViewItem

        DebugLog("TCPInbound connection received.  Status = " & e.StatusCode.ToString)
        If e.StatusCode = 0 Then
            strIPaction = "OnConnected -- Get remote host"
            strRemoteHost = tcpIpdaemon.Connections.Item(e.ConnectionId).RemoteHost
            strIPaction = ""
            ' The count is read before the new entry is added, so it excludes this connection.
            UserSessionLog("Received incoming connection " & e.ConnectionId & " from " & strRemoteHost & " Current connection count = " & lstConnections.Count.ToString)
            RoutingLog("---  " & strSiteCallsign & " received incoming connection " & e.ConnectionId & " from " & strRemoteHost & " Current connection count = " & lstConnections.Count.ToString & "  ---", False)

            objItem = New ListViewItem
            objItem.Text = "<Pending>"
            ' The Tag carries the connection ID with the placeholder row that is queued for
            ' display.
            objItem.Tag = e.ConnectionId
            queAddToConnectionsDisplay.Enqueue(objItem)

            Try
                ' A reused ID would make SortedList.Add throw on a duplicate key, so the stale
                ' entry is closed and removed first.
                If lstConnections.ContainsKey(e.ConnectionId) Then
                    'Don't replace TCPConnection() -- RemoveConnectionInstance performs additional required cleanup
                    RemoveConnectionInstance(e.ConnectionId, "Remove old connection with same ID")
                    RoutingLog("[OnConnected] Remove old connection with same ID: " & e.ConnectionId, False)
                End If
                lstConnections.Add(e.ConnectionId, New TCPConnection(Me, e.ConnectionId, strRemoteHost))
            Catch ex As Exception
                Exception("TCPInbound new connection old check exception = " & ex.Message, False)
            End Try
        Else
            DebugLog("[TCPInbound.OnConnected] " & e.StatusCode.ToString & " " & e.Description)
            Exception("[TCPInbound.OnConnected] " & e.StatusCode.ToString & " " & e.Description, False)
            Exception("[TCPInbound.OnConnected] Remote host " & tcpIpdaemon.Connections(e.ConnectionId).RemoteHost, False)
        End If
    End Sub

    Public Sub EnableConnections(blnAllowConnections As Boolean)
        ' Acts only on a real change of state, so the log lines record transitions and not
        ' repeated requests.
        If tcpIpdaemon.Listening <> blnAllowConnections Then
            'Control whether RMS Relay accepts TCP connections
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

    Public ReadOnly Property Connections As Integer
        Get
            Try
                Return lstConnections.Count
            Catch
                Exception("[TCPInbound.Connections] Error getting connection count: " & Err.Description, False)
                Return 0
            End Try
        End Get
    End Property

    Public Sub PurgeStuckConnections()
        Dim i As Integer
        Dim strKey As String
        Dim objConnection As TCPConnection
        Dim objKeys As IList
        Dim lstStuckConnections As List(Of String)

        ' Holding SyncRoot for the whole scan keeps the key list and the removals consistent with
        ' any other synchronized access to lstConnections.
        SyncLock lstConnections.SyncRoot
            Try
                'Purge stuck connections
                lstStuckConnections = New List(Of String)
                With lstConnections
                    ' GetKeyList is a live view of the keys, and removing items while enumerating
                    ' it would invalidate the enumeration. Stuck keys are therefore collected and
                    ' removed only after the loop ends.
                    objKeys = .GetKeyList

                    For Each strKey In objKeys
                        objConnection = lstConnections(strKey)
                        If objConnection IsNot Nothing Then
                            ' Both limits are in minutes. For example, with intMaxIdleTime = 10, a
                            ' connection whose last I/O was 15 minutes ago is older than Now minus
                            ' 10 minutes, so it is purged. A connection that is active but started
                            ' before the intMaxConnectionTime cutoff is purged as well.
                            If objConnection.dttLastIO < Now.AddMinutes(0 - intMaxIdleTime) Or objConnection.dttStart < Now.AddMinutes(0 - intMaxConnectionTime) Then
                                ' The socket is dropped in the daemon before the TCPConnection is
                                ' closed.
                                Disconnect(objConnection.strConnectionId)
                                objConnection.Close("PurgeStuckConnections")
                                lstStuckConnections.Add(strKey)
                                queDeleteFromConnectionsDisplay.Enqueue(strKey)
                                RoutingLog("Terminate stuck session " & strKey, False)
                                DebugLog("PurgeStuckConnections: Terminate stuck session " & strKey)
                            End If
                        Else
                            'Keys reference a TCPConnection with a null object -- delete this possibly stuck connection
                            lstStuckConnections.Add(strKey)
                            queDeleteFromConnectionsDisplay.Enqueue(strKey)
                            RoutingLog("Terminate stuck session " & strKey, False)
                            DebugLog("PurgeStuckConnections: Terminate stuck session " & strKey)
                        End If
                    Next strKey
                End With

                'Remove references to stuck connections
                For Each strKey In lstStuckConnections
                    Try
                        lstConnections.Remove(strKey)
                    Catch
                        Exception("PurgeStuckConnections exception removing from lstConnections: " & Err.Description, False)
                    End Try
                Next
            Catch ex As Exception
                Exception("PurgeStuckConnections exception: " & ex.Message, False)
            End Try
        End SyncLock
    End Sub

    Private Sub OnReadyToSend(s As Object, e As nsoftware.IPWorks.IpdaemonReadyToSendEventArgs) Handles tcpIpdaemon.OnReadyToSend
        'Pass OnReadyToSend via object TCPInbound
        DebugLog("TCPInbound: OnReadyToSend")
        ' The SortedList indexer returns Nothing for an unknown key, so an event for an untracked
        ' connection is ignored.
        Dim objConnection As TCPConnection = CType(lstConnections(e.ConnectionId), TCPConnection)
        If objConnection IsNot Nothing Then objConnection.ReadyToSend()
    End Sub

    Private Sub OnDataIn(s As Object, e As nsoftware.IPWorks.IpdaemonDataInEventArgs) Handles tcpIpdaemon.OnDataIn
        Dim objConnection As TCPConnection

        objConnection = lstConnections.Item(e.ConnectionId)
        ' Empty or missing payloads are skipped, so DataInFromUser receives only non-empty byte
        ' arrays.
        If objConnection IsNot Nothing AndAlso e IsNot Nothing AndAlso e.TextB IsNot Nothing AndAlso e.TextB.Length > 0 Then
            strIPaction = "OnDataIn -- receive data.  Length = " & e.TextB.Length
            objConnection.DataInFromUser(e.TextB)
            strIPaction = ""
        End If
        strIPaction = ""
    End Sub

    Private Sub OnDisconnected(s As System.Object, e As nsoftware.IPWorks.IpdaemonDisconnectedEventArgs) Handles tcpIpdaemon.OnDisconnected
        'A user's session has disconnected
        UserSessionLog("Disconnection of " & e.ConnectionId)
        DebugLog("Disconnection of " & e.ConnectionId)
        ' The same cleanup path as for duplicate IDs, so the entry is closed, removed and queued
        ' for deletion from the display.
        RemoveConnectionInstance(e.ConnectionId, "TCP disconnect")
    End Sub

    Private Sub OnError(s As System.Object, e As nsoftware.IPWorks.IpdaemonErrorEventArgs) Handles tcpIpdaemon.OnError
        Dim errstr As String

        errstr = e.Description
        DebugLog("[TCPInbound.OnError] " & errstr & " Last action = " & strIPaction)
        ' Messages that contain either of these texts are written only to the debug log and are
        ' kept out of the user session log.
        If Not errstr.Contains("An existing connection was forcibly closed") And Not errstr.Contains("11404313") Then
            UserSessionLog("[TCPInbound.OnError] " & errstr & " Last action = " & strIPaction)
        End If
    End Sub

    Public Sub Disconnect(strconnectionID As String)
        If Not tcpIpdaemon Is Nothing Then
            ' Disconnect is attempted only for a connection the daemon still knows and still
            ' reports as connected. Any exception it raises is swallowed, so callers can proceed
            ' to close their own objects.
            If tcpIpdaemon.Connections.Item(strconnectionID) IsNot Nothing Then
                If tcpIpdaemon.Connections.Item(strconnectionID).Connected Then
                    strIPaction = "OnDisconnectTimer.Disconnect"
                    Try
                        tcpIpdaemon.Disconnect(strconnectionID)
                    Catch
                    End Try
                    strIPaction = ""
                End If
            End If
        End If
    End Sub

    Public Sub CloseAllConnections(strCloseCaller As String)
        Dim strConnectionID As String
        Dim objConnection As TCPConnection
        Dim lstKeys As List(Of String)
        Dim enmKeys As IDictionaryEnumerator

        SyncLock lstConnections.SyncRoot
            Try
                If lstConnections.Count > 0 Then
                    'Populate List object with key values of SortedList for subsequent enumeration
                    lstKeys = New List(Of String)
                    ' The keys are copied into a separate list so the loop does not depend on
                    ' lstConnections staying unchanged while connections close.
                    enmKeys = lstConnections.GetEnumerator
                    While enmKeys.MoveNext
                        strConnectionID = enmKeys.Key
                        lstKeys.Add(strConnectionID)
                    End While

                    For Each strConnectionID In lstKeys
                        'Use object key values sequentially to access SortedList items, which will be modified
                        objConnection = lstConnections(strConnectionID)
                        If objConnection IsNot Nothing Then
                            Disconnect(objConnection.strConnectionId)
                            objConnection.Close(strCloseCaller)
                            RoutingLog("CloseAllConnections - Close TCP connection " + objConnection.strConnectionId, False)
                        End If

                    Next
                    ' Clearing after the loop removes every entry, including any the loop skipped
                    ' because its value was Nothing.
                    lstConnections.Clear()
                End If
            Catch
                Exception("[TCPInbound.CloseAllConnections] " & Err.Description, False)
            End Try
        End SyncLock
    End Sub

    'Close inbound connection
    Public Sub Close(strCloseCaller As String)
        strIPaction = "Close"
        Try
            If Not tcpIpdaemon Is Nothing Then
                ' Only the daemon is disposed here; tracked connections are left alone, so
                ' CloseAllConnections is the call that closes them.
                tcpIpdaemon.Dispose()
            End If
        Catch ex As Exception
        End Try
        strIPaction = ""
    End Sub

    Public Sub RemoveConnectionInstance(strConnectionId As String, strReason As String)
        Try
            DebugLog("RemoveConnectionInstance called by " & strReason)
            UserSessionLog("RemoveConnectionInstance called by " & strReason)
            RoutingLog("Removing connection " & strConnectionId & " : " & strReason, False)
            ' An ID that is not tracked is skipped, but it is still queued for deletion from the
            ' display below.
            If lstConnections.ContainsKey(strConnectionId) Then
                Dim objConnection As TCPConnection = lstConnections(strConnectionId)
                If objConnection IsNot Nothing Then
                    ' The TCPConnection is closed before the entry is removed, so its cleanup
                    ' still runs even though the list no longer references it.
                    objConnection.Close("RemoveConnectionInstance: " & strReason)
                    RoutingLog("Remove connection " & strConnectionId, False)
                End If
                lstConnections.Remove(strConnectionId)
            End If
            queDeleteFromConnectionsDisplay.Enqueue(strConnectionId)
        Catch
            Exception("[RemoveConnectionInstance] " & Err.Description, False)
        End Try
    End Sub
End Class
