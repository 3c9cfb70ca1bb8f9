''' <summary>
''' Routing information as a hybrid radio-network relay builds, loads and reports it: the matrix is
''' made from the central service's network data (the store of the WinlinkInterop stand-in) with
''' the propagation engine beside the program (GeneratePropagationMatrixFile), loaded again
''' (SetUpRoutingInformation) and reported with the station's parameters (ReportParameters).
''' </summary>
Public Class RoutingInformationTests
    Implements IDisposable

    Private ReadOnly strRoot As String
    Private ReadOnly strStore As String
    Private ReadOnly objServer As System.Net.Sockets.TcpListener
    Private ReadOnly strOldStore As String = Environment.GetEnvironmentVariable("WINLINK_STORE")
    Private ReadOnly strOldServer As String = Environment.GetEnvironmentVariable("WINLINK_SERVER")
    Private ReadOnly objOldRouting As RoutingLib.RouteCalculation = RMS_Relay.Globals.objRouting
    Private ReadOnly objOldInterop As WinlinkInterop.WinlinkInterop = RMS_Relay.Globals.objWL2KInterop
    Private ReadOnly blnOldInternet As Boolean = RMS_Relay.Globals.blnInternetAvailable

    ''' <summary>
    ''' The globals as Main_Load and tmrStartup_Tick set them for K1AAA, a hold-for-Internet relay
    ''' forwarding over the radio network with an HF modem host (Trimode's ini and program) in its
    ''' folder: folders, Main's interop and routing objects, the network and message databases.
    ''' The central server is a listener on a free port, its data a store folder of this test.
    ''' </summary>
    Public Sub New()
        strRoot = Path.Combine(Path.GetTempPath(), "rmsrelay-tests", "routing-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        strStore = strRoot & "Store" & Path.DirectorySeparatorChar
        Dim strTrimode As String = strRoot & "Trimode" & Path.DirectorySeparatorChar
        For Each strFolder As String In {strStore, strTrimode, strRoot & "Data", strRoot & "Logs", strRoot & "Messages"}
            Directory.CreateDirectory(strFolder)
        Next
        File.WriteAllLines(strTrimode & "RMS Trimode.ini", {"[Registration]", "Base Callsign=K1AAA", "[Site Properties]", "Grid Square=FN42", "Service Code=PUBLIC", "[Pactor TNC]", "Enabled=True"})
        File.WriteAllText(strTrimode & "RMS Trimode.exe", "")

        objServer = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        objServer.Start()
        Environment.SetEnvironmentVariable("WINLINK_SERVER", "127.0.0.1:" & CType(objServer.LocalEndpoint, System.Net.IPEndPoint).Port.ToString)
        Environment.SetEnvironmentVariable("WINLINK_STORE", strStore)

        Dim strIniFile As String = strRoot & "RMS Relay.ini"
        If Not strIniFile.Contains(":\") Then strIniFile = strIniFile.Replace("/", "\")
        RMS_Relay.Globals.objINIFile = New INIFile(strIniFile, True, False)
        RMS_Relay.Globals.strDataDirectory = strRoot & "Data" & Path.DirectorySeparatorChar
        RMS_Relay.Globals.strLogsDirectory = strRoot & "Logs" & Path.DirectorySeparatorChar
        RMS_Relay.Globals.strMessageDirectory = strRoot & "Messages" & Path.DirectorySeparatorChar
        RMS_Relay.Globals.strBaseCallsign = "K1AAA"
        RMS_Relay.Globals.strSiteCallsign = "K1AAA"
        RMS_Relay.Globals.strServiceCodes = "PUBLIC"
        RMS_Relay.Globals.strGridSquare = "FN42"
        RMS_Relay.Globals.strPassword = ""
        RMS_Relay.Globals.enmOperatingMode = RMS_Relay.Globals.OperatingMode.HoldForInternet
        RMS_Relay.Globals.enmHFForwardMode = RMS_Relay.Globals.HFForwardMode.RadioNetwork
        RMS_Relay.Globals.strTrimodeFolder = strTrimode.Replace("/", "\")

        RMS_Relay.Globals.objMain = New Main
        RMS_Relay.Globals.objWL2KInterop.SetLogsFolder(RMS_Relay.Globals.strLogsDirectory)
        Assert.True(RMS_Relay.Globals.objWL2KInterop.TestInternet("RoutingInformationTests", False))
        RMS_Relay.Globals.blnForwardingProtocolAvailable = RMS_Relay.Globals.IsForwardingProtocolAvailable()
        RMS_Relay.Globals.blnForwardViaPactor = RMS_Relay.Globals.blnPactorEnabled
        RMS_Relay.Globals.blnTrimodeInstalled = RMS_Relay.Globals.IsTrimodeAvailable()
        Assert.True(RMS_Relay.Globals.NeedRoutingInformation())

        RMS_Relay.Globals.objSQLdatabase = Nothing
        Assert.True(RMS_Relay.Globals.InitializeSQLdatabase(True))
        RMS_Relay.Globals.objRouting.SetLocalSQLdatabase(RMS_Relay.Globals.objSQLdatabase)
        RMS_Relay.Globals.objLocalDatabase = New LocalDatabase
        ' The program folder holds the propagation engine (dvoa.dll), as the build puts it here. Set
        ' last: each INIFile opened sets it to the folder of the running program (here the runner).
        RMS_Relay.Globals.strExecutionDirectory = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        WaitForBuildToEnd()
        RMS_Relay.Globals.CloseSQLdatabase()
        RMS_Relay.Globals.objMain.Dispose()
        RMS_Relay.Globals.objMain = Nothing
        RMS_Relay.Globals.objRouting = objOldRouting
        RMS_Relay.Globals.objWL2KInterop = objOldInterop
        RMS_Relay.Globals.blnInternetAvailable = blnOldInternet
        RMS_Relay.Globals.enmOperatingMode = RMS_Relay.Globals.OperatingMode.Normal
        RMS_Relay.Globals.enmHFForwardMode = RMS_Relay.Globals.HFForwardMode.None
        RMS_Relay.Globals.objINIFile = Nothing
        objServer.Stop()
        Environment.SetEnvironmentVariable("WINLINK_STORE", strOldStore)
        Environment.SetEnvironmentVariable("WINLINK_SERVER", strOldServer)
        Try
            Directory.Delete(strRoot, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The build thread goes on with its follow-up steps after a waiting caller is released.
    ''' </summary>
    Private Shared Sub WaitForBuildToEnd()
        Dim dttLimit As Date = Date.UtcNow.AddSeconds(60)
        While RMS_Relay.Globals.thrMakeProp IsNot Nothing And Date.UtcNow < dttLimit
            Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Four relays of the network publish themselves and their channels to the central service;
    ''' N3CCC refuses K1AAA. With blnFullMpsList, 5000 users have chosen their pickup stations,
    ''' KD9XYZ among them with K4DDD.
    ''' </summary>
    Private Sub FillStore(ByVal blnFullMpsList As Boolean)
        For Each strStation As String In {"K1AAA FN42 7102000", "W2BBB FN20 7103500", "N3CCC FM18 7105000", "K4DDD EM73 10145500"}
            Dim strParts() As String = strStation.Split(" "c)
            If strParts(0) <> "K1AAA" Then Assert.Equal("", RMS_Relay.Globals.objRouting.RegisterRMSRelay(strParts(0), "", "1.0", "*HARANNNN", "PUBLIC", strParts(1)))
            Assert.Equal("", RMS_Relay.Globals.objWL2KInterop.PostGatewayChannelRecord(strParts(0), strParts(0), strParts(1), CInt(strParts(2)), 18, 0, 0, 0, 0, 0, "00-23", "PUBLIC"))
        Next
        Assert.Equal("", RMS_Relay.Globals.objRouting.RegisterExcludedRMS("N3CCC", "", "K1AAA"))

        Dim lstMPS As New List(Of WinlinkServiceClasses.MessagePickupStationRecord)
        lstMPS.Add(New WinlinkServiceClasses.MessagePickupStationRecord With {.Callsign = "KD9XYZ", .MpsCallsign = "K4DDD", .Timestamp = Date.UtcNow})
        If blnFullMpsList Then
            For intUser As Integer = 0 To 4999
                lstMPS.Add(New WinlinkServiceClasses.MessagePickupStationRecord With {.Callsign = "KB" & (intUser Mod 10).ToString & ChrW(65 + intUser \ 260) & ChrW(65 + (intUser \ 10) Mod 26) & "A", .MpsCallsign = "W2BBB", .Timestamp = Date.UtcNow})
            Next
        End If
        File.WriteAllText(strStore & "MPS.json", WinlinkInterop.JsonSerializer(Of List(Of WinlinkServiceClasses.MessagePickupStationRecord)).Serialize(lstMPS))
    End Sub

    <Fact>
    Public Sub MatrixIsBuiltLoadedAndReported()
        FillStore(True)

        ' Make matrix, waiting for the build as DialogWorking shows it.
        Assert.Equal("", RMS_Relay.Globals.GeneratePropagationMatrixFile(True, False, True))
        WaitForBuildToEnd()
        For Each strFile As String In {"PropagationMatrix.dat", "RMSForwarding.txt", "RMStoCMSchannels.txt", "RMStoCMSpropagation.dat", "MPS.txt"}
            Assert.True(File.Exists(RMS_Relay.Globals.strDataDirectory & strFile), strFile)
        Next

        ' A new start loads what was built.
        RMS_Relay.Globals.objRouting = New RoutingLib.RouteCalculation
        RMS_Relay.Globals.blnHaveRoutingTable = False
        Assert.Equal("", RMS_Relay.Globals.SetUpRoutingInformation())
        Assert.True(RMS_Relay.Globals.blnHaveRoutingTable)
        Dim lstRoute As List(Of RoutingLib.RMSnode) = RMS_Relay.Globals.objRouting.ComputeRoute("K1AAA", "N3CCC", False, 500, 15)
        Assert.Equal(3, lstRoute.Count)
        Assert.Contains(lstRoute(1).m_strCallsign, {"W2BBB", "K4DDD"})
        Assert.True(lstRoute(2).m_dblFreq > 0 And lstRoute(2).m_dblDelay > lstRoute(1).m_dblDelay)
        Assert.Equal({"K4DDD"}, RMS_Relay.Globals.objRouting.GetMPS("KD9XYZ"))

        ' The station report carries the hashes of the files it was built from.
        Dim strError As String = Nothing
        Dim strReport As String = New ReportParameters().PackageParameters(True, strError)
        Assert.Equal("", strError)
        Dim objMisc As XMLlib.XMLelement = New XMLlib.XMLclass().Parse(strReport, True).Find("misc")
        Assert.Equal("K1AAA", objMisc.ValueOf("callsign", ""))
        Assert.Equal(RMS_Relay.Globals.objRouting.GetDataHash("MPS.txt", ""), objMisc.ValueOf("mps_hash", ""))
        Assert.Equal("True", objMisc.ValueOf("request_network_update", ""))
    End Sub

    <Fact>
    Public Sub MissingMatrixShortMpsListAndPostOfficeAreReported()
        Assert.Equal("Unable to open " & RMS_Relay.Globals.strDataDirectory & "NetworkParameters.dat", RMS_Relay.Globals.SetUpRoutingInformation())
        Assert.False(RMS_Relay.Globals.blnHaveRoutingTable)

        ' Fewer than 5000 MPS records count as an incomplete download: no MPS.txt, so no matrix.
        FillStore(False)
        Assert.Equal("The required files are not available to make the propagation matrix", RMS_Relay.Globals.GeneratePropagationMatrixFile(True, False, True))
        WaitForBuildToEnd()
        Assert.False(File.Exists(RMS_Relay.Globals.strDataDirectory & "MPS.txt"))
        Assert.False(File.Exists(RMS_Relay.Globals.strDataDirectory & "PropagationMatrix.dat"))

        RMS_Relay.Globals.enmOperatingMode = RMS_Relay.Globals.OperatingMode.PostOffice
        Assert.Equal("You cannot build a propagation matrix while running a a network post office.  You must have HF radio access.", RMS_Relay.Globals.GeneratePropagationMatrixFile(True, False, True))
        Assert.Null(RMS_Relay.Globals.thrMakeProp)
    End Sub

    <Fact>
    Public Sub StationReportNeedsTheModemHostSettings()
        RMS_Relay.Globals.strTrimodeFolder = (strRoot & "Elsewhere" & Path.DirectorySeparatorChar).Replace("/", "\")
        Dim strError As String = Nothing
        Assert.Equal("", New ReportParameters().PackageParameters(False, strError))
        Assert.Equal("Unable to open Trimode.ini file in " & RMS_Relay.Globals.strTrimodeFolder, strError)
    End Sub

End Class
