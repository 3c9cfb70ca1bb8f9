''' <summary>
''' Forwarding a radio network message from relay W1AW to relay K1ABC: by HF through the modem host
''' (the stand-in of stubs/ModemHost, which HFInterface starts from the relay's modem host folder as
''' it starts the real program) and by telnet to K1ABC as a co-located RMS. Both relays are radio
''' network nodes, a mode the registration key guards; start-up refuses it here, so each relay is set
''' up in an application domain of its own (Station) as start-up sets up such a node, and the
''' session windows run as Main opens them.
''' </summary>
Public Class ForwardingTests

    ''' <summary>
    ''' One relay: folders, ini, databases, routing and the listener of start-up, a message stored
    ''' as a radio-only client leaves it, and the HF and telnet session windows.
    ''' </summary>
    Public Class Station
        Inherits MarshalByRefObject

        Public Sub Open(strRoot As String, strCallsign As String, strGrid As String, strProperties As String)
            OpenRelayFolder(strRoot, "[Properties]" & vbCrLf & strProperties)
            RMS_Relay.Globals.strBaseCallsign = strCallsign
            RMS_Relay.Globals.strSiteCallsign = strCallsign
            RMS_Relay.Globals.strGridSquare = strGrid
            RMS_Relay.Globals.strTrimodeFolder = RMS_Relay.Globals.objINIFile.GetString("Properties", "Trimode folder", RMS_Relay.Globals.strTrimodeFolder)
            ' Settings › Operating Mode & HF Forwarding: hold for Internet, radio network
            ' forwarding, and (Simulate Internet outage) no Internet.
            RMS_Relay.Globals.enmOperatingMode = RMS_Relay.Globals.OperatingMode.HoldForInternet
            RMS_Relay.Globals.enmHFForwardMode = RMS_Relay.Globals.HFForwardMode.RadioNetwork
            RMS_Relay.Globals.blnSimulateInternetOutage = True
            RMS_Relay.Globals.objWL2KInterop = New WinlinkInterop.WinlinkInterop("RMS Relay")
            RMS_Relay.Globals.StartLogEntryThread()
            Assert.True(RMS_Relay.Globals.InitializeSQLdatabase(True))
            RMS_Relay.Globals.objLocalDatabase = New LocalDatabase
            RMS_Relay.Globals.objConnectionTracking = New ConnectionTracking
            RMS_Relay.Globals.objRouting = New RoutingLib.RouteCalculation
            RMS_Relay.Globals.objRouting.SetProgramFolder(Path.GetDirectoryName(GetType(Station).Assembly.Location) & Path.DirectorySeparatorChar)
            RMS_Relay.Globals.objRouting.SetDataFolder(RMS_Relay.Globals.strDataDirectory)
            RMS_Relay.Globals.objRouting.SetLogsFolder(RMS_Relay.Globals.strLogsDirectory)
        End Sub

        ''' <summary>
        ''' What the station registers with the network while it has the Internet
        ''' (RegisterNetworkParameters).
        ''' </summary>
        Public Sub Register()
            Assert.Equal("", RMS_Relay.Globals.objRouting.RegisterRMSRelay(RMS_Relay.Globals.strBaseCallsign, "", "1.0", RMS_Relay.Globals.GetRmsRelayOptions(False), RMS_Relay.Globals.strServiceCodes, RMS_Relay.Globals.strGridSquare))
        End Sub

        ''' <summary>
        ''' The propagation work of start-up (download, matrix, MPS of the users), then
        ''' SetUpRoutingInformation as start-up runs it.
        ''' </summary>
        Public Sub MakeRouting(strMPS As String)
            Dim strOptions As String = RMS_Relay.Globals.GetRmsRelayOptions(False)
            Assert.Equal("", RMS_Relay.Globals.objRouting.DownloadPropagationInformation(RMS_Relay.Globals.strBaseCallsign, strOptions, RMS_Relay.Globals.strServiceCodes))
            Assert.Equal("", RMS_Relay.Globals.objRouting.MakePropagationMatrix(RMS_Relay.Globals.strBaseCallsign, RMS_Relay.Globals.strServiceCodes, strOptions))
            File.WriteAllText(RMS_Relay.Globals.strDataDirectory & "MPS.txt", strMPS)
            Dim strRoot As String = RMS_Relay.Globals.strExecutionDirectory
            Assert.Equal("", RMS_Relay.Globals.SetUpRoutingInformation())
            ' Its network parameters file (an INIFile) sets the folder back to the program's own.
            RMS_Relay.Globals.strExecutionDirectory = strRoot
        End Sub

        Public Sub Listen(intPort As Integer)
            RMS_Relay.Globals.strIncomingConnectionIP = "127.0.0.1"
            RMS_Relay.Globals.intIncomingConnectionPort = intPort
            RMS_Relay.Globals.objTCPInbound = New TCPInbound()
        End Sub

        ''' <summary>
        ''' A message a radio-only client leaves here for strTo; its storage ID names the RMS it is
        ''' routed to.
        ''' </summary>
        Public Function StoreRadioMessage(strMessageId As String, strTo As String) As String
            Dim objMessage As New LocalMessage
            objMessage.SetMessageID(strMessageId)
            objMessage.SetSender("N0SND")
            objMessage.AddAddress(strTo)
            objMessage.SetSubject("Radio network test " & strMessageId)
            objMessage.SetBody("Hello from " & RMS_Relay.Globals.strSiteCallsign)
            Assert.Equal("", objMessage.SaveNewMessage(True, False, True))
            Return RMS_Relay.Globals.objLocalDatabase.GetPendingOutboundRMS(RMS_Relay.Globals.ConnectionType.RadioNetwork, True, True, False).Single.strFirstMessageId
        End Function

        Public Function PendingFor(strUser As String) As String()
            Return RMS_Relay.Globals.objLocalDatabase.GetPendingMessageIdList(New ArrayList From {strUser}, True).Values.Cast(Of String).ToArray
        End Function

        ''' <summary>
        ''' The stations the message went to, as View › Messages forwarded lists them.
        ''' </summary>
        Public Function ForwardedTo(strStorageId As String) As String()
            Return RMS_Relay.Globals.objLocalDatabase.GetDestinationList(strStorageId).Select(Function(d) d.ForwardedTo).ToArray
        End Function

        ''' <summary>
        ''' "callsign reason" for each station View › RMS being held lists.
        ''' </summary>
        Public Function HeldStations() As String()
            Return RMS_Relay.Globals.UnreachableRMSList().Select(Function(b) b.m_strItem & " " & b.m_enmReason.ToString).ToArray
        End Function

        Public Function HoldReason(strStorageId As String) As String
            If RMS_Relay.Globals.GetMessageHoldingTime(strStorageId) <= 0 Then Return ""
            Return RMS_Relay.Globals.MessageFailureInfo(strStorageId).strReason
        End Function

        Public Function ModemHostProcessId() As Integer
            Return RMS_Relay.Globals.intTrimodeProcessID
        End Function

        ''' <summary>
        ''' Opens the session window as Main's DoAutomaticSend / DoAutomaticTelnetSend do, on a thread
        ''' of its own with its message loop, and returns its progress text once it has closed
        ''' itself (Nothing when it has not closed in time).
        ''' </summary>
        Public Function RunSession(blnHF As Boolean) As String
            Dim strProgress As String = Nothing
            Dim objThread As New Threading.Thread(
                Sub()
                    Dim objForm As Windows.Forms.Form
                    If blnHF Then
                        RMS_Relay.Globals.dlgHFForwarding = New HFSession(HFSession.HFSessionType.AutomaticRadioNetwork)
                        objForm = RMS_Relay.Globals.dlgHFForwarding
                    Else
                        RMS_Relay.Globals.dlgTelnetForwarding = New TelnetSession(RMS_Relay.Globals.TelnetSessionType.AutomaticRadioNetwork)
                        objForm = RMS_Relay.Globals.dlgTelnetForwarding
                    End If
                    Dim objProgress As Windows.Forms.Control = objForm.Controls.Find(If(blnHF, "txtHFProgress", "txtTelnetProgress"), True).Single
                    AddHandler objForm.FormClosed, Sub() strProgress = objProgress.Text
                    Windows.Forms.Application.Run(objForm)
                End Sub)
            objThread.SetApartmentState(Threading.ApartmentState.STA)
            objThread.IsBackground = True
            objThread.Start()
            If Not objThread.Join(TimeSpan.FromMinutes(4)) Then Return Nothing
            Return strProgress
        End Function

        ''' <summary>
        ''' One telnet link to the co-located relay as TelnetSession.StartConnection opens it:
        ''' Connect's result, the link state and what the window would show.
        ''' </summary>
        Public Function ConnectTelnet(intPort As Integer) As String
            Dim objSession As New TelnetSession(RMS_Relay.Globals.TelnetSessionType.AutomaticRadioNetwork)
            Dim objInterface As New TelnetInterface(objSession, Nothing, True)
            objInterface.SetRMS(New RMS_Relay.Globals.clsCoLocatedRMS With {.strCallsign = "K1ABC", .strIPAddress = "127.0.0.1", .intPort = intPort})
            Dim blnConnected As Boolean = objInterface.Connect()
            Dim strResult As String = blnConnected.ToString & " " & objInterface.GetLinkState().ToString & vbCrLf &
                objSession.Controls.Find("txtTelnetProgress", True).Single.Text
            objInterface.Close(True)
            objSession.Dispose()
            Return strResult
        End Function

        Public Sub Close()
            RMS_Relay.Globals.blnMainClosing = True
            If RMS_Relay.Globals.objTCPInbound IsNot Nothing Then RMS_Relay.Globals.objTCPInbound.Close("test end")
            RMS_Relay.Globals.CloseSQLdatabase()
            RMS_Relay.Globals.StopLogEntryThread()
        End Sub
    End Class

    ''' <summary>
    ''' A free loopback port; with blnPair the next port is free too.
    ''' </summary>
    Private Shared Function FreePort(Optional blnPair As Boolean = False) As Integer
        Do
            Dim objListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            objListener.Start()
            Dim intPort As Integer = CType(objListener.LocalEndpoint, Net.IPEndPoint).Port
            objListener.Stop()
            If Not blnPair Then Return intPort
            Try
                Dim objNext As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, intPort + 1)
                objNext.Start()
                objNext.Stop()
                Return intPort
            Catch ex As Net.Sockets.SocketException
            End Try
        Loop
    End Function

    ''' <summary>
    ''' W1AW (FN31) with a message for N0USR, whose message pickup station is K1ABC (FN42),
    ''' listening on its incoming port; the modem host is set up by its MODEMHOST_* environment,
    ''' which the program it is started from passes on.
    ''' </summary>
    Private Shared Sub RunTwoStations(strSender As String, strModemHostBusy As String, objTest As Action(Of Station, Station, String))
        Dim strRoot As String = Path.Combine(Path.GetTempPath(), "rmsrelay-tests", "fwd-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Dim strSavedStore As String = Environment.GetEnvironmentVariable("WINLINK_STORE")
        Dim objSetup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(GetType(Station).Assembly.Location),
                                                 .ConfigurationFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}
        ' The modem host's build output, laid out as the solution builds it.
        Dim strModemHost As String = Path.GetFullPath(Path.Combine(objSetup.ApplicationBase, "..", "..", "..", "..", "..", "stubs", "ModemHost", "bin", "Release", "net48")) & Path.DirectorySeparatorChar
        Dim intCommandPort As Integer = FreePort(True)
        Dim intIncomingPort As Integer = FreePort()
        Dim lstDomains As New List(Of AppDomain)
        Dim objA As Station = Nothing
        Dim objB As Station = Nothing
        Try
            Environment.SetEnvironmentVariable("WINLINK_STORE", strRoot & "Store")
            Environment.SetEnvironmentVariable("MODEMHOST_PORT", intCommandPort.ToString)
            Environment.SetEnvironmentVariable("MODEMHOST_TARGETS", "K1ABC=127.0.0.1:" & intIncomingPort.ToString)
            Environment.SetEnvironmentVariable("MODEMHOST_PASSWORD", RMS_Relay.Globals.strHamPassword)
            Environment.SetEnvironmentVariable("MODEMHOST_BUSY", strModemHostBusy)
            For Each strName As String In {"A", "B"}
                Dim objDomain As AppDomain = AppDomain.CreateDomain("relay" & strName, Nothing, objSetup)
                lstDomains.Add(objDomain)
                Dim objStation As Station = CType(objDomain.CreateInstanceAndUnwrap(GetType(Station).Assembly.FullName, GetType(Station).FullName), Station)
                If strName = "A" Then objA = objStation Else objB = objStation
            Next
            ' Settings › Operating Mode & HF Forwarding (modem host folder, address and command
            ' port) and Settings › Co-located hybrid RMS.
            objA.Open(strRoot & "A" & Path.DirectorySeparatorChar, "W1AW", "FN31pr",
                      "Trimode folder=" & strModemHost & vbCrLf & "Trimode IP Address=127.0.0.1" & vbCrLf & "Trimode Command Port=" & intCommandPort.ToString & vbCrLf &
                      If(strSender = "telnet", "Enable CoLocated RMS=True" & vbCrLf & "CoLocatedRMS=K1ABC;127.0.0.1;" & intIncomingPort.ToString & vbCrLf, ""))
            objB.Open(strRoot & "B" & Path.DirectorySeparatorChar, "K1ABC", "FN42ch", "")
            objA.Register()
            objB.Register()
            ' The channels both stations report.
            Dim lstChannels As New List(Of WinlinkServiceClasses.GatewayChannelReportRecord)
            For Each strStation As String In {"W1AW FN31pr", "K1ABC FN42ch"}
                For Each intFrequency As Integer In {3585000, 7102000, 10145000, 14109000}
                    lstChannels.Add(New WinlinkServiceClasses.GatewayChannelReportRecord With {.Callsign = strStation.Split(" "c)(0), .Gridsquare = strStation.Split(" "c)(1),
                                                                                              .Frequency = intFrequency, .Mode = 18, .Hours = "00-23", .ServiceCode = "PUBLIC"})
                Next
            Next
            File.WriteAllText(strRoot & "Store" & Path.DirectorySeparatorChar & "Channels.json", WinlinkInterop.JsonSerializer(Of List(Of WinlinkServiceClasses.GatewayChannelReportRecord)).Serialize(lstChannels))
            objA.MakeRouting("N0USR:K1ABC" & vbCrLf)
            objB.Listen(intIncomingPort)
            objTest(objA, objB, objA.StoreRadioMessage("RADIONET0001", "N0USR"))
        Finally
            Dim intModemHost As Integer = If(objA Is Nothing, 0, objA.ModemHostProcessId())
            For Each objStation As Station In {objA, objB}
                Try
                    If objStation IsNot Nothing Then objStation.Close()
                Catch
                End Try
            Next
            For Each objDomain As AppDomain In lstDomains
                Try
                    AppDomain.Unload(objDomain)
                Catch
                End Try
            Next
            If intModemHost > 0 Then
                Try
                    Diagnostics.Process.GetProcessById(intModemHost).Kill()
                Catch
                End Try
            End If
            For Each strName As String In {"MODEMHOST_PORT", "MODEMHOST_TARGETS", "MODEMHOST_PASSWORD", "MODEMHOST_BUSY"}
                Environment.SetEnvironmentVariable(strName, Nothing)
            Next
            Environment.SetEnvironmentVariable("WINLINK_STORE", strSavedStore)
            Try
                Directory.Delete(strRoot, True)
            Catch
            End Try
        End Try
    End Sub

    <Fact>
    Public Sub RadioNetworkMessageGoesOverTheModemHostToItsPickupStation()
        RunTwoStations("HF", "",
            Sub(objA, objB, strStorageId)
                Dim strProgress As String = objA.RunSession(True)
                Assert.True(strProgress IsNot Nothing, "The session window did not close")
                Assert.Contains("*** Calling K1ABC", strProgress)
                Assert.Contains("*** The connection to K1ABC was successful.", strProgress)
                Assert.Contains("---  Shutting down session  ---", strProgress)
                Assert.Equal({"K1ABC"}, objA.ForwardedTo(strStorageId))
                Assert.Equal({strStorageId}, objB.PendingFor("N0USR"))
            End Sub)
    End Sub

    ''' <summary>
    ''' A busy channel is not called: the station is recorded busy, which holds it (View › RMS
    ''' being held), so the session finds nothing more to call and the message waits.
    ''' </summary>
    <Fact>
    Public Sub BusyChannelIsNotCalledAndItsStationHeld()
        RunTwoStations("HF", "all",
            Sub(objA, objB, strStorageId)
                Dim strProgress As String = objA.RunSession(True)
                Assert.True(strProgress IsNot Nothing, "The session window did not close")
                Assert.Contains("*** Channel busy: K1ABC", strProgress)
                Assert.DoesNotContain("*** Calling K1ABC", strProgress)
                Assert.Contains("There are no pending RMS connections for outgoing messages.", strProgress)
                Assert.Contains("K1ABC Busy", objA.HeldStations())
                Assert.Equal({""}, objA.ForwardedTo(strStorageId))
                Assert.Empty(objB.PendingFor("N0USR"))
            End Sub)
    End Sub

    ''' <summary>
    ''' The co-located relay refuses the telnet login: HFConnection answers "Password :" with
    ''' "CMSTelnet", and LocalConnection takes only the password the code hides (strHamPassword).
    ''' The link fails, the station is marked unreachable and the message held for it.
    ''' </summary>
    <Fact>
    Public Sub RefusedTelnetLoginHoldsTheMessageForTheCoLocatedRelay()
        RunTwoStations("telnet", "",
            Sub(objA, objB, strStorageId)
                Dim strProgress As String = objA.RunSession(False)
                Assert.True(strProgress IsNot Nothing, "The session window did not close")
                Assert.Contains("*** Successfully connected to K1ABC", strProgress)
                Assert.Contains("***  Disconnected.", strProgress)
                Assert.Equal("ConnectFail", objA.HoldReason(strStorageId))
                Assert.Contains("K1ABC Unreachable", objA.HeldStations())
                Assert.Equal({""}, objA.ForwardedTo(strStorageId))
                Assert.Empty(objB.PendingFor("N0USR"))
            End Sub)
    End Sub

    ''' <summary>
    ''' A co-located relay that does not answer: Connect gives up at once and fails the link.
    ''' </summary>
    <Fact>
    Public Sub TelnetLinkToARelayThatDoesNotAnswerFails()
        RunTwoStations("telnet", "",
            Sub(objA, objB, strStorageId)
                Dim strResult As String = objA.ConnectTelnet(FreePort())
                Assert.StartsWith("False LinkFailed", strResult)
                Assert.Contains("*** Unable to connect to K1ABC at 127.0.0.1", strResult)
            End Sub)
    End Sub

End Class
