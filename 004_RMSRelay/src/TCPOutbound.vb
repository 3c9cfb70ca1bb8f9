Option Compare Text
Imports nsoftware.IPWorks
Imports System.Threading
''' <summary>
''' Represents the uplink for one user session, owned by a TCPConnection. With SSL, a reader thread
''' pulls data from objSSL; without it, Ipport events deliver data. Both paths end in
''' ProcessReceivedData, which sends data on to the user. Send forwards user data upstream and
''' inspects it for a callsign, a SID or keyboard command, and an ;FW: list.
''' </summary>
Public Class TCPOutbound
    ''' <summary>
    ''' Nothing until Open succeeds, and set back to Nothing by Close.
    ''' </summary>
    Private objCMSconnection As WinlinkInterop.Enumerations.CMSconnection = Nothing
    ''' <summary>
    ''' Assigned only on the non-SSL path; assigning it hooks up the Handles methods below.
    ''' </summary>
    Private WithEvents objIPPort As Ipport
    Private strConnectionId As String
    Private strRemoteAddress As String
    Private strUsersHandled() As String
    ''' <summary>
    ''' Filled from the first data the user sends after Open.
    ''' </summary>
    Private strUser As String
    Private objTCPConnection As TCPConnection
    ''' <summary>
    ''' blnFW is set once an ;FW: line has been seen, and blnUser once a SID or keyboard command has
    ''' been seen.
    ''' </summary>
    Private blnFW As Boolean
    Private blnUser As Boolean
    ''' <summary>
    ''' Gates Disconnected: the user is disconnected only while this is True.
    ''' </summary>
    Private blnEstablished As Boolean
    ''' <summary>
    ''' While True, this session is counted by IncrementHFconnections. Every path that clears it
    ''' calls DecrementHFconnections once.
    ''' </summary>
    Private blnHF As Boolean = False
    '2009-10-01
    Private blnWaitingForCMSCallsignPrompt As Boolean = True
    ''' <summary>
    ''' Used only on the SSL path.
    ''' </summary>
    Public thrReadTcpClient As Thread = Nothing
    '

    Public Sub New(ByVal objParent As TCPConnection, ByVal strNewConnectionId As String, ByVal strNewRemoteAddress As String, ByVal blnHFconnection As Boolean)
        ' New tcp connection to CMS.
        objTCPConnection = objParent
        strConnectionId = strNewConnectionId
        strRemoteAddress = strNewRemoteAddress
        blnHF = blnHFconnection
        strUser = ""
        blnUser = False
        blnFW = False
        blnEstablished = False
        ' The count is taken at construction, so an Open failure or Close must give it back.
        If blnHF Then IncrementHFconnections()
    End Sub
    ''' <summary>
    ''' Returns False if no server connection was made, otherwise sets up the transport. The caller
    ''' must check the result.
    ''' </summary>
    Public Function Open() As Boolean
        ' Open the outbound, uplink Internet TCP socket.
        objCMSconnection = objWL2KInterop.ConnectToServer("", 8773, True, 20) '2009-09-30  20 retries
        ' Nothing means ConnectToServer did not reach a server.
        If objCMSconnection Is Nothing Then
            ' The WinlinkInterop.Telnet object will have written a message on the window about the failure.
            Dim blnInternet As Boolean = objWL2KInterop.TestInternet("Relay: TCPOutbound", False)
            UserSessionLog("TCPOutbound: Unable to open an outgoing connection to a CMS.  Internet available = " & blnInternet.ToString)
            DebugLog("TCPOutbound: Unable to open an outgoing connection to a CMS.  Internet available = " & blnInternet.ToString)
            RoutingLog("TCPOutbound: Unable to open an outgoing connection to a CMS.  Internet available = " & blnInternet.ToString, False)
            If blnHF Then
                DecrementHFconnections()
                ' blnHF is cleared so a later Close does not decrement the count a second time.
                blnHF = False
            End If
            Open = False
            Return Open
        End If

        ' SSL data does not arrive through Ipport events, so a thread reads it. The Nothing check
        ' prevents a second reader from starting.
        If objCMSconnection.blnSSL Then
            ' Start TCPClient read thread
            If thrReadTcpClient Is Nothing Then
                thrReadTcpClient = New Thread(AddressOf TcpClientRead)
                thrReadTcpClient.Priority = ThreadPriority.Normal
                ' A background thread does not keep the process alive at exit.
                thrReadTcpClient.IsBackground = True
                thrReadTcpClient.Start()
            End If
        Else
            ' Assigning the WithEvents field routes this connection's Ipport events to the
            ' handlers below.
            objIPPort = objCMSconnection.objIPPort
            objIPPort.AcceptData = True  ' Start listening for data
        End If

        UserSessionLog("Connected to " & objCMSconnection.strCMSCity & " CMS.")
        IoTrace("Out to CMS", "Connected to " & objCMSconnection.strCMSCity & " CMS.")

        ' Resets the inspection state so parsing starts fresh for this uplink.
        blnUser = False
        blnFW = False
        blnEstablished = True
        strUser = ""
        Open = True
    End Function
    Private Sub StopTcpClientRead()
        ' Kill the reader thread gently
        KillThread(thrReadTcpClient)
    End Sub
    ''' <summary>
    ''' Blocks on SSL Read into a 2048-byte buffer. The loop exits when Read throws, when it returns
    ''' 0 at end of stream, or when Close clears objCMSconnection. It then calls Disconnected, which
    ''' disconnects the user if the link is still established.
    ''' </summary>
    Private Sub TcpClientRead()
        ' Read from the CMS and pass the data to the client
        Dim bytBuf() As Byte = New Byte(2047) {}
        Dim intReadLen As Integer

        While objCMSconnection IsNot Nothing AndAlso objCMSconnection.objTcpClient IsNot Nothing
            Try
                If objCMSconnection Is Nothing OrElse objCMSconnection.objSSL Is Nothing Then Exit While
                intReadLen = objCMSconnection.objSSL.Read(bytBuf, 0, bytBuf.Length) '2014.09.08  
            Catch exSSL As Exception
                Exit While
            End Try
            If intReadLen = 0 Then Exit While
            ' Copy the read data to the exact sized array
            Dim bytData() As Byte = New Byte(intReadLen - 1) {}
            Array.Copy(bytBuf, bytData, intReadLen)

            ' Publish the read data
            ProcessReceivedData(bytData)

        End While
        ' Drop into here if the socket fails

        thrReadTcpClient = Nothing
        ' Runs on the reader thread. After Close, blnEstablished is False, so the user is not
        ' disconnected again.
        Disconnected()
        ' Jump out of this thread by design
    End Sub
    ''' <summary>
    ''' Clearing blnHF together with the decrement keeps the HF count from dropping twice.
    ''' </summary>
    Public Sub Close()
        blnUser = False
        blnFW = False
        strUser = ""
        blnEstablished = False
        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
        End If
        objCMSconnection = Nothing

        If blnHF Then
            DecrementHFconnections()
            blnHF = False
        End If
    End Sub
    ''' <summary>
    ''' Sends data upstream first, then inspects it. A failed SSL write returns before the
    ''' inspection; a non-SSL write while not connected is skipped quietly and inspection continues.
    ''' </summary>
    Public Sub Send(ByVal bytData() As Byte)
        ' Data from user.  

        If objCMSconnection Is Nothing Then Return

        ' The caller's breadcrumb is saved here and put back at the end.
        Dim strSave As String = strIPaction
        strIPaction = "Starting Send"

        If objCMSconnection.blnSSL Then
            Try
                objCMSconnection.objSSL.Write(bytData)
            Catch
                Exception("[TCPOutbound.Send] Exception on SSL write to CMS: " & Err.Description, False)
                strIPaction = strSave
                Return
            End Try
        Else
            If objIPPort IsNot Nothing Then
                If objIPPort.Connected Then
                    IoTrace("Out to CMS", bytData)
                    Try
                        objIPPort.DataToSendB = bytData
                    Catch
                        Exception("[TCPOutbound.Send] Exception on non-SSL write to CMS: " & Err.Description, False)
                        strIPaction = strSave
                        Return
                    End Try
                End If
            End If
        End If
        ' Only the first chunk becomes strUser. Example: ".abcd-x" becomes ".ABCD-X", every "-X"
        ' is removed to give ".ABCD", and since its length is over 3 the period is dropped, giving
        ' "ABCD".
        If strUser = "" Then
            strIPaction = "Send: Getting data out of bytData (1)"
            strUser = GetString(bytData, 0, -1).ToUpper.Trim
            strUser = strUser.Replace("-X", "")
            strIPaction = "Send: Length from bytData (1) = " & strUser.Length
            If strUser.Length > 3 Then
                strIPaction = "Send: Checking for period.  Length = " & strUser.Length
                If strUser.StartsWith(".") Then strUser = strUser.Substring(1).Trim
            End If
        End If
        strIPaction = "Send: Finished getting first bytData"
        ' Inspection continues on each chunk until both a user marker and an ;FW: line have been
        ' seen.
        If Not blnUser Or Not blnFW Then
            ' Look for Keyboard command, SID, or FW command
            strIPaction = "Send: Second get from bytData"
            Dim strData As String = GetString(bytData, 0, -1).ToUpper.Trim
            strIPaction = "Send: Length of data from second bytData = " & strData.Length
            If Not blnUser Then
                strIPaction = "Send: Check for SID.  Length = " & strData.Length
                ' A SID is a bracketed string containing B2F; a keyboard command is recognised by
                ' its first two characters appearing in strKeyboardCommands.
                If strData.Length >= 3 Then
                    If (strData.StartsWith("[") And strData.EndsWith("]") And strData.Contains("B2F")) _
                    Or strKeyboardCommands.Contains(strData.Substring(0, 2).Trim) Then
                        blnUser = True
                        ' HF sessions never update the local user database.
                        If Not blnHF Then objLocalDatabase.UpdateLocalUser(strUser, blnAutoAddLocalUsers)
                    End If
                ElseIf strData.Length >= 2 Then
                    ' Check for keyboard command
                    strIPaction = "Send: Check for keyboard command.  Length = " & strData.Length
                    ' Two-character data can only match a keyboard command, because a bracketed
                    ' SID needs at least three characters.
                    If strKeyboardCommands.Contains(strData.Substring(0, 2).Trim) Then
                        blnUser = True
                        If Not blnHF Then objLocalDatabase.UpdateLocalUser(strUser, blnAutoAddLocalUsers)
                    End If
                End If
            End If
            ' Requires more than 7 characters and a leading ";FW:".
            If Not blnFW AndAlso strData.Length > 7 Then
                strIPaction = "Send: Check for ;FW.  Length = " & strData.Length
                If strData.StartsWith(";FW:") Then
                    blnFW = True
                    If Not blnHF Then
                        ' Each entry with an empty strStatus has its callsign recorded; entries
                        ' with a status only have it logged.
                        Dim objFWlist As List(Of FWentry) = ProcessFWlist(strData)
                        strUsersHandled = strData.Split(" "c)
                        strIPaction = "Send: UpdateLocalUser.  Count = " & strUsersHandled.Count
                        ' The value of this if is that we're carrying the from
                        ' address, and if the message goes to user only at the
                        ' next CMS, we know where to send it.

                        For Each objEntry As FWentry In objFWlist
                            If objEntry.strStatus = "" Then
                                objLocalDatabase.UpdateLocalUser(objEntry.strCallsign, blnAutoAddLocalUsers)
                            Else
                                UserSessionLog(objEntry.strStatus)
                            End If
                        Next

                    End If
                End If
            End If
        End If
        strIPaction = strSave
    End Sub
    ''' <summary>
    ''' Closes the CMS link and unhooks Ipport events. The HF count and objCMSconnection are left
    ''' for Close to release.
    ''' </summary>
    Public Sub DisconnectedFromUser()
        If objCMSconnection IsNot Nothing Then objCMSconnection.Close()
        objIPPort = Nothing
    End Sub
    Private Sub OnConnected(ByVal source As Object, ByVal e As IpportConnectedEventArgs) Handles objIPPort.OnConnected
        ' On a failed connect the user is told and disconnected after 5 seconds. The flags are
        ' reset in either case.
        If e.StatusCode <> 0 Then ' 2010-05-01 Removed negative
            ' Can't connect to CMS.  We tried and couldn't even get one -- because an active one might exist at a Central Office, so we should
            ' expect connection failures if other active CMSs may be running.
            objTCPConnection.SendDataToUser(GetBytes("Connection to CMS failed: " & e.Description & vbNewLine))
            objTCPConnection.DisconnectFromUser(5000) ' Disconnect the user with a 5-second delay.
        End If
        blnUser = False
        blnFW = False
        blnEstablished = True
        strUser = ""
    End Sub
    Private Sub OnDataIn(ByVal source As Object, ByVal e As IpportDataInEventArgs) Handles objIPPort.OnDataIn
        ' Data from CMS.  Sent to the user.
        ' Note: WILL NOT BE CALLED IF SSL
        ProcessReceivedData(e.TextB)
    End Sub
    ''' <summary>
    ''' Both transports deliver incoming data here.
    ''' </summary>
    Private Sub ProcessReceivedData(ByVal bytData() As Byte)
        ' Data from CMS to be sent to the user

        IoTrace("In from CMS", bytData)
        '2009-10-01  Prepend the user's login callsign on the CMS callsign prompt
        Dim strData As String = ByteArrayToString(bytData)
        ' The chunk holding the prompt is never forwarded to the user. If GetCallsignForCMS
        ' returns an empty string, nothing is sent back either.
        If blnWaitingForCMSCallsignPrompt AndAlso strData.ToUpper.Contains("CALLSIGN :") Then
            ' Get the callsign to send to the CMS
            blnWaitingForCMSCallsignPrompt = False
            Dim strCallsign As String = objTCPConnection.GetCallsignForCMS
            If strCallsign <> "" Then
                ' The reply goes through Send, so it is also inspected; if strUser is still empty,
                ' it is set from this callsign.
                Send(StringToByteArray(strCallsign))
            End If
        Else
            objTCPConnection.SendDataToUser(bytData)
        End If

    End Sub
    Private Sub OnDisconnected(ByVal source As Object, ByVal e As IpportDisconnectedEventArgs) Handles objIPPort.OnDisconnected
        Disconnected()
    End Sub
    ''' <summary>
    ''' Also reached from the SSL reader thread. The blnEstablished check skips the user disconnect
    ''' after Close.
    ''' </summary>
    Private Sub Disconnected()
        ' Normal if server terminates session after sending the last message.
        If blnEstablished Then
            objTCPConnection.DisconnectFromUser(5000) ' Disconnect the user with a 5-second delay.
        End If
    End Sub
    Private Sub OnStatus(ByVal s As Object, ByVal e As IpportConnectionStatusEventArgs) Handles objIPPort.OnConnectionStatus
        ' Non-zero statuses are logged unless they are forcibly-closed errors.
        If e.StatusCode <> 0 Then ' 2009-08-26 Added Error 10054 to log skip
            If Not e.Description.Contains("An existing connection was forcibly closed") Then
                ' This error occurs on forced close of the UTHP listener.  These exceptions should be listed in the App log.
                Exception("[TCPOutbound.OnStatus] " & e.Description, False)
            End If
        End If
    End Sub
    Private Sub OnError(ByVal s As Object, ByVal e As IpportErrorEventArgs) Handles objIPPort.OnError
        Exception("[TCPOutbound.OnError] " & e.Description, False)
    End Sub
End Class
