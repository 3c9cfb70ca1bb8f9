' Relays one user session to a CMS and back. Open connects through objWL2KInterop. Over SSL, a
' background thread reads the secured stream; otherwise the IPWorks Ipport events deliver the
' data. Both paths feed ProcessReceivedData, which answers the first "CALLSIGN :" prompt itself
' and forwards everything else to the parent TCPConnection. Send writes user data to the CMS and
' also inspects early traffic to learn the user's callsign, whether the session is a B2F or
' keyboard user, and any ";FW:" list, recording local users unless the session is HF. The HF
' connection counter is incremented at construction and decremented when Open fails or Close runs.
Option Compare Text
Imports System.Threading
Public Class TCPOutbound
    Private objCMSconnection As WinlinkInterop.Enumerations.CMSconnection = Nothing
    Private WithEvents objIPPort As nsoftware.IPWorks.Ipport
    Private strConnectionId As String
    Private strRemoteAddress As String
    ''' <summary>
    ''' Filled only from a ";FW:" line in Send, where its count appears in the strIPaction
    ''' breadcrumb.
    ''' </summary>
    Private strUsersHandled() As String
    Private strUser As String
    Private objTCPConnection As TCPConnection
    Private blnFW As Boolean
    Private blnUser As Boolean
    Private blnEstablished As Boolean
    Private blnHF As Boolean = False
    ''' <summary>
    ''' True until the first "CALLSIGN :" prompt arrives, so only that first prompt is answered
    ''' automatically.
    ''' </summary>
    Private blnWaitingForCMSCallsignPrompt As Boolean = True

    Public thrReadTcpClient As Thread = Nothing

    Public Sub New(objParent As TCPConnection, strNewConnectionId As String, strNewRemoteAddress As String, blnHFconnection As Boolean)
        objTCPConnection = objParent
        strConnectionId = strNewConnectionId
        strRemoteAddress = strNewRemoteAddress
        blnHF = blnHFconnection
        strUser = ""
        blnUser = False
        blnFW = False
        blnEstablished = False

        If blnHF Then
            IncrementHFconnections()
        End If

    End Sub

    Public Function Open() As Boolean
        ' A result of Nothing means no CMS connection was made, and the caller receives False.
        objCMSconnection = objWL2KInterop.ConnectToServer("", 8773, True, 20)

        If objCMSconnection Is Nothing Then
            Dim internetAvailable As Boolean = objWL2KInterop.TestInternet("Relay: TCPOutbound", False)
            UserSessionLog("TCPOutbound: Unable to open an outgoing connection to a CMS.  Internet available = " & internetAvailable.ToString)
            DebugLog("TCPOutbound: Unable to open an outgoing connection to a CMS.  Internet available = " & internetAvailable.ToString)
            RoutingLog("TCPOutbound: Unable to open an outgoing connection to a CMS.  Internet available = " & internetAvailable.ToString, False)

            If blnHF Then
                ' Balances the increment made in the constructor for HF sessions when no
                ' connection is made.
                DecrementHFconnections()
            End If

            Return False
        End If

        If objCMSconnection.blnSSL Then
            ' Only one reader thread is started, and TcpClientRead clears this field when it
            ' exits.
            If thrReadTcpClient Is Nothing Then
                thrReadTcpClient = New System.Threading.Thread(AddressOf TcpClientRead)
                thrReadTcpClient.Priority = ThreadPriority.Normal
                thrReadTcpClient.Start()
            End If
        Else
            objIPPort = objCMSconnection.objIPPort
            ' Plain connections use the interop's Ipport. Assigning it to the WithEvents field
            ' attaches this class's handlers to it.
            objIPPort.AcceptData = True
        End If

        UserSessionLog("Connected to " & objCMSconnection.strCMSCity & " CMS.")
        IoTrace("Out to CMS", "Connected to " & objCMSconnection.strCMSCity & " CMS.")
        blnUser = False
        blnFW = False
        blnEstablished = True
        strUser = ""
        Return True
    End Function

    Private Sub StopTcpClientRead()
        KillThread(thrReadTcpClient)
    End Sub

    Private Sub TcpClientRead()
        Dim bytData(2047) As Byte
        Dim bytRecdData() As Byte
        Dim Bytes As Integer

        ' The loop ends on a read exception, or when Read returns 0, which means the stream was
        ' closed.
        While objCMSconnection IsNot Nothing AndAlso objCMSconnection.objTcpClient IsNot Nothing
            Try
                Bytes = objCMSconnection.objSSL.Read(bytData, 0, bytData.Length)
            Catch
                Exit While
            End Try
            If Bytes = 0 Then
                Exit While
            End If

            ' Only the bytes actually read are copied. For example, a 300-byte read yields a
            ' 300-element array, indexes 0 to 299.
            ReDim bytRecdData(0 To Bytes - 1)
            Array.Copy(bytData, bytRecdData, Bytes)

            ProcessReceivedData(bytRecdData)
        End While

        thrReadTcpClient = Nothing
        ' Notifies the user side, but only if the session is still marked established.
        Disconnected()
    End Sub

    Public Sub Close()
        blnUser = False
        blnFW = False
        strUser = ""

        ' Cleared before the connection is closed, so disconnect events raised by this close do
        ' not trigger DisconnectFromUser.
        blnEstablished = False
        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
        End If
        objCMSconnection = Nothing

        If blnHF Then
            DecrementHFconnections()
        End If
    End Sub

    Public Sub Send(bytData() As Byte)
        Dim strWorking As String
        Dim strTemp As String
        Dim intX As Integer
        Dim objFWlist As List(Of FWentry)
        Dim strOldAction As String

        strOldAction = strIPaction

        strIPaction = "Starting Send"
        If objCMSconnection.blnSSL Then
            objCMSconnection.objSSL.Write(bytData)
        Else
            If Not objIPPort Is Nothing Then
                If objIPPort.Connected Then
                    IoTrace("Out to CMS", bytData)
                    objIPPort.DataToSendB = bytData
                End If
            End If
        End If

        ' The first data sent is taken as the user's callsign. For example, ".user-x" becomes
        ' ".USER-X", then ".USER" after removing "-X", and finally "USER" because it is longer
        ' than 3 characters and starts with a period.
        If strUser = "" Then
            strIPaction = "Send: Getting data out of bytData (1)"
            strUser = GetString(bytData, 0, -1).ToUpper.Trim
            strUser = strUser.Replace("-X", "")
            strIPaction = "Send: Length from bytData (1) = " & strUser.Length
            If strUser.Length > 3 Then
                strIPaction = "Send: Checking for period.  Length = " & strUser.Length
                If strUser.StartsWith(".") Then
                    strUser = strUser.Substring(1).Trim
                End If
            End If
        End If
        strIPaction = "Send: Finished getting first bytData"

        ' The inspection continues until both the user flag and the forward-list flag have been
        ' set; after that, Send only passes data through.
        If Not blnUser Or Not blnFW Then
            strIPaction = "Send: Second get from bytData"
            strWorking = GetString(bytData, 0, -1).ToUpper.Trim
            strIPaction = "Send: Length of data from second bytData = " & strWorking.Length
            If Not blnUser Then
                strIPaction = "Send: Check for SID.  Length = " & strWorking.Length
                If strWorking.Length >= 3 Then
                    'This user session is not yet recognized to be a local RMS users
                    'this is the first opportunity to find an incoming user's sequence number
                    If strWorking.StartsWith("[") And strWorking.EndsWith("]") And strWorking.Contains("B2F") Or strKeyboardCommands.Contains(strWorking.Substring(0, 2).Trim) Then
                        blnUser = True
                        If Not blnHF Then
                            objLocalDatabase.UpdateLocalUser(strUser, blnAutoAddLocalUsers)
                        End If
                    End If
                ElseIf strWorking.Length >= 2 Then
                    strIPaction = "Send: Check for keyboard command.  Length = " & strWorking.Length
                    If strKeyboardCommands.Contains(strWorking.Substring(0, 2).Trim) Then
                        blnUser = True
                        If Not blnHF Then
                            objLocalDatabase.UpdateLocalUser(strUser, blnAutoAddLocalUsers)
                        End If
                    End If
                End If
            End If

            If Not blnFW Then
                ' The length test rules out text too short to hold ";FW:" and at least one
                ' callsign.
                If strWorking.Length > 7 Then
                    strIPaction = "Send: Check for ;FW.  Length = " & strWorking.Length
                    If strWorking.StartsWith(";FW:") Then
                        ' Set even for HF sessions, so the forward list is examined only once per
                        ' session.
                        blnFW = True
                        'This user session is not yet recognized to be a local RMS user
                        'capture all user addresses handled by this session to be sure
                        'that the all are identified as local subscribers
                        If Not blnHF Then
                            objFWlist = ProcessFWlist(strWorking)
                            strUsersHandled = strWorking.Split(" "c)
                            strIPaction = "Send: UpdateLocalUser.  Count = " & strUsersHandled.Count
                            For Each objFW As FWentry In objFWlist
                                ' An entry with an empty status is recorded as a local user; any
                                ' other status is only logged.
                                If objFW.strStatus = "" Then
                                    objLocalDatabase.UpdateLocalUser(objFW.strCallsign, blnAutoAddLocalUsers)
                                Else
                                    UserSessionLog(objFW.strStatus)
                                End If
                            Next
                        End If
                    End If
                End If
            End If

        End If
        ' Restores the caller's breadcrumb, because Send is also called from the CMS receive path.
        strIPaction = strOldAction
    End Sub

    Public Sub DisconnectedFromUser()
        'Disconnect connection to CMS when connection to user disconnects
        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
        End If
        ' Releasing the WithEvents field detaches its handlers, so no further Ipport events reach
        ' this instance.
        objIPPort = Nothing
    End Sub

    Private Sub OnConnected(source As Object, e As nsoftware.IPWorks.IpportConnectedEventArgs) Handles objIPPort.OnConnected
        If e.StatusCode <> 0 Then
            'Error making connection
            objTCPConnection.SendDataToUser(GetBytes("Connection to CMS failed: " & e.Description & vbCrLf))
            ' The failure text is sent to the user before the user connection is closed.
            objTCPConnection.DisconnectFromUser(5000)
        End If

        ' The session state is reset whatever the status code, so a later Send starts callsign and
        ' user detection again.
        blnUser = False
        blnFW = False
        blnEstablished = True
        strUser = ""
    End Sub

    Private Sub OnDataIn(source As Object, e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPort.OnDataIn
        ProcessReceivedData(e.TextB)
    End Sub

    Private Sub ProcessReceivedData(bytData() As Byte)
        Dim strWorking As String
        Dim strResponse As String

        IoTrace("In from CMS", bytData)
        strWorking = ByteArrayToString(bytData)

        ' The chunk that holds the prompt is answered and not forwarded to the user. The reply
        ' goes through Send, so it also sets strUser if that is still empty.
        If blnWaitingForCMSCallsignPrompt AndAlso strWorking.ToUpper.Contains("CALLSIGN :") Then
            blnWaitingForCMSCallsignPrompt = False

            strResponse = objTCPConnection.GetCallsignForCMS
            ' If no callsign is available, nothing is sent, and the prompt is still consumed.
            If strResponse <> "" Then
                Send(StringToByteArray(strResponse))
            End If
        Else
            objTCPConnection.SendDataToUser(bytData)
        End If

    End Sub

    Private Sub OnDisconnected(source As Object, e As nsoftware.IPWorks.IpportDisconnectedEventArgs) Handles objIPPort.OnDisconnected
        Disconnected()
    End Sub

    Private Sub Disconnected()
        ' Only an established session is closed toward the user, which keeps a deliberate Close
        ' from echoing back.
        If blnEstablished Then
            'A CMS disconnected a TCP connection
            objTCPConnection.DisconnectFromUser(5000)
        End If
    End Sub

    Private Sub OnStatus(s As System.Object, e As nsoftware.IPWorks.IpportConnectionStatusEventArgs) Handles objIPPort.OnConnectionStatus
        If e.StatusCode <> 0 Then
            ' Forced closes are expected on disconnect and are not reported as exceptions.
            If Not e.Description.Contains("An existing connection was forcibly closed") Then
                Exception("[TCPOutbound.OnStatus] " & e.Description, False)
            End If
        End If
    End Sub

    Private Sub OnError(s As System.Object, e As nsoftware.IPWorks.IpportErrorEventArgs) Handles objIPPort.OnError
        Exception("[TCPOutbound.OnError] " & e.Description, False)
    End Sub

End Class
