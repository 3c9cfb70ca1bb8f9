''' <summary>
''' The broker the MQTT tests talk to: the mosquitto that .ci/run started (its port in the
''' environment variable MQTT_TEST_PORT), or else a mosquitto started here on a free loopback port
''' and stopped after the tests.
''' </summary>
Public Class MqttBroker
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly objProcess As Diagnostics.Process

    Public Sub New()
        Dim strPort As String = Environment.GetEnvironmentVariable("MQTT_TEST_PORT")
        If Not String.IsNullOrEmpty(strPort) Then
            Port = CInt(strPort)
        Else
            Port = FreeLoopbackPort()
            ' Debian installs the broker in /usr/sbin, which a user's PATH may lack.
            Dim objStart As New Diagnostics.ProcessStartInfo(If(File.Exists("/usr/sbin/mosquitto"), "/usr/sbin/mosquitto", "mosquitto"), "-p " & Port.ToString)
            objStart.UseShellExecute = False
            objStart.RedirectStandardOutput = True
            objStart.RedirectStandardError = True
            objProcess = Diagnostics.Process.Start(objStart)
            objProcess.BeginOutputReadLine()
            objProcess.BeginErrorReadLine()
        End If
        Assert.True(MqttTests.WaitUntil(Function() Accepts()), "No MQTT broker on port " & Port.ToString)
    End Sub

    Private Function Accepts() As Boolean
        Try
            Using objClient As New Net.Sockets.TcpClient("127.0.0.1", Port)
            End Using
            Return True
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If objProcess Is Nothing Then Exit Sub
        Try
            objProcess.Kill()
            objProcess.WaitForExit(5000)
        Catch
        End Try
        objProcess.Dispose()
    End Sub
End Class

''' <summary>
''' The MQTT job against that broker, set up as start-up does: ConnectMQTTserver connects objMQTT
''' as the ini [MQTT] settings say; another station's report comes back through
''' ConnectionTracking.CheckReports (Main.4's poll) as a busy RMS and frequency for the routing;
''' SendPendingMQTTEvents publishes what ReportEvent stored while the relay was not connected; and
''' reports that are not JSON, too large or about no valid callsign change nothing.
''' </summary>
Public Class MqttTests
    Implements IClassFixture(Of MqttBroker), IDisposable

    Private ReadOnly intBrokerPort As Integer

    Public Sub New(objBroker As MqttBroker)
        intBrokerPort = objBroker.Port
        LocalDatabaseTests.OpenStore()
        Dim strIniFile As String = strExecutionDirectory & "RMS Relay.ini"
        If Not strIniFile.Contains(":\") Then strIniFile = strIniFile.Replace("/", "\")
        objINIFile = New INIFile(strIniFile, True, False)
        objINIFile.WriteString("MQTT", "Server", "127.0.0.1")
        objINIFile.WriteInteger("MQTT", "Port", intBrokerPort)
        objRouting = New RoutingLib.RouteCalculation
        objMQTT = Nothing
        dttLastMQTTconnectFail = Date.MinValue
        SyncLock objQueueLock
            queMQTTreports.Clear()
        End SyncLock
        objConnectionTracking = New ConnectionTracking
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If objMQTT IsNot Nothing Then objMQTT.Close()
        objMQTT = Nothing
        objConnectionTracking = Nothing
        objRouting = Nothing
        objINIFile = Nothing
    End Sub

#Region "Helpers"

    Friend Shared Function WaitUntil(fncDone As Func(Of Boolean), Optional intSeconds As Integer = 30) As Boolean
        Dim dttLimit As Date = Date.UtcNow.AddSeconds(intSeconds)
        Do
            If fncDone() Then Return True
            Threading.Thread.Sleep(100)
        Loop While Date.UtcNow < dttLimit
        Return fncDone()
    End Function

    Private Sub ConnectRelay()
        ConnectMQTTserver()
        Assert.True(WaitUntil(Function() MQTTconnected()), "The relay did not connect to the broker on port " & intBrokerPort.ToString)
    End Sub

    ''' <summary>
    ''' Another station's report, published as mosquitto_pub would, acknowledged by the broker.
    ''' </summary>
    Private Sub Publish(strTopic As String, strJson As String)
        Assert.Equal("", New WinlinkMQTT.MQTT("127.0.0.1", intBrokerPort, "", "").Publish(strTopic, strJson))
    End Sub

    Private Shared Function TrimodeReport(strEvent As String, strCallsign As String, strFrequency As String) As String
        Return "{""Type"":""Trimode"",""Event"":""" & strEvent & """,""Callsign"":""" & strCallsign & """,""Frequency"":""" & strFrequency & """}"
    End Function

    ''' <summary>
    ''' One pass of Main.4's poll, then whether strRMS is on the busy list.
    ''' </summary>
    Private Shared Function Busy(strRMS As String) As Boolean
        objConnectionTracking.CheckReports()
        Return objConnectionTracking.GetBusyRMS().Contains(strRMS)
    End Function

    Private Shared Function QueuedReports() As List(Of MQTTreport)
        SyncLock objQueueLock
            Return queMQTTreports.ToArray().Cast(Of MQTTreport).ToList
        End SyncLock
    End Function

#End Region

    <Fact>
    Public Sub StationReportHoldsItsRmsAndFrequencyUntilItDisconnects()
        ' Our path to K1ABC on 7102 kHz is good enough (50 + bias 10 >= 40) for its use to matter.
        File.WriteAllText(strDataDirectory & "NetworkParameters.dat", "")
        File.WriteAllLines(strDataDirectory & "AllChannels.dat", {"K1ABC|FN42|7102000|18|00-23|PUBLIC"})
        File.WriteAllLines(strDataDirectory & "PropagationMatrix.dat", {"W1AW/K1ABC!HARANNNN!10;10:4@7102000#4=" & String.Join("|", Enumerable.Repeat("50;90", 24))})
        objRouting.SetProgramFolder(strExecutionDirectory)
        objRouting.SetDataFolder(strDataDirectory)
        objRouting.SetLogsFolder(strLogsDirectory)
        Assert.Equal("", objRouting.LoadPropagationMatrix(strBaseCallsign, "PUBLIC", "*HARANNNN"))
        ConnectRelay()

        Publish("winlink/programs/event", TrimodeReport("Connected", "K1ABC-10", "7102000"))
        Assert.True(WaitUntil(Function() Busy("K1ABC")))

        ' What View > RMS being held lists and the routing avoids: the gateway, held 3 minutes at a
        ' time while it stays busy, and its frequency in kHz.
        Dim objHeld As RoutingLib.BlockClass = UnreachableRMSList(True, True).Single(Function(b) b.m_strItem = "K1ABC")
        Assert.Equal(RoutingLib.BlockReason.Busy, objHeld.m_enmReason)
        Assert.Equal(3.0, objHeld.m_dblDelay)
        Assert.Equal({"7102.0"}, BusyFrequencyList().Select(Function(b) b.m_strItem).ToArray)

        Publish("winlink/programs/event", TrimodeReport("Disconnected", "K1ABC-10", "7102000"))
        Assert.True(WaitUntil(Function() Not Busy("K1ABC")))
        Assert.Empty(objConnectionTracking.GetBusyFrequencies())
    End Sub

    <Fact>
    Public Sub EventStoredWhileNotConnectedIsPublishedAndLeavesTheStore()
        ' SendPendingMQTTEvents publishes only while the server of the WINLINK_SERVER setting answers.
        Dim objServer As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        objServer.Start()
        Dim strServer As String = Environment.GetEnvironmentVariable("WINLINK_SERVER")
        Dim intDelay As Integer = intStartupDelay
        Environment.SetEnvironmentVariable("WINLINK_SERVER", "127.0.0.1:" & CType(objServer.LocalEndpoint, Net.IPEndPoint).Port.ToString)
        Dim objSender As New SendPendingMQTTEvents
        Try
            ' No broker connection yet: the report is stored with LogRelayEvent.
            ReportEvent("RelayStopping", "", "", "", "", "Shutting down for the MQTT test")
            ConnectRelay()

            intStartupDelay = 0
            objSender.StartSendingPendingMQTTEvents()
            ' The relay's own subscription hears it back from the broker.
            Assert.True(WaitUntil(Function() QueuedReports().Any(Function(r) r.Topic = "winlink/programs/event" AndAlso r.Json.Contains("""Event"":""RelayStopping""")), 60))
        Finally
            objSender.StopSendingPendingMQTTEvents()
            intStartupDelay = intDelay
            Environment.SetEnvironmentVariable("WINLINK_SERVER", strServer)
            objServer.Stop()
        End Try
        Assert.Empty(objLocalDatabase.RelayEventGetAll())
    End Sub

    <Fact>
    Public Sub ReportsThatAreNotJsonTooLargeOrWithoutACallsignChangeNothing()
        ConnectRelay()

        Publish("winlink/programs/event", "{not json")
        Publish("winlink/programs/relay", "[1,2")
        ' Over the 16 KB a report may have: dropped unread.
        Publish("winlink/programs/event", TrimodeReport("Connected", "K3BIG", "7102000").Replace("}", ",""Details"":""" & New String("x"c, 16 * 1024) & """}"))
        Publish("winlink/programs/event", TrimodeReport("Connected", "NOT-A-CALLSIGN", "7102000"))
        ' The reports after a bad one are still read.
        Publish("winlink/programs/event", TrimodeReport("Connected", "K2OK-1", "14105000"))

        Assert.True(WaitUntil(Function() Busy("K2OK")))
        Assert.Equal({"K2OK"}, objConnectionTracking.GetBusyRMS().ToArray)
        Assert.Empty(QueuedReports())
    End Sub

End Class
