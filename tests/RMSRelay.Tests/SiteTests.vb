''' <summary>
''' Site helpers that need no window: the registration-key check refuses, the forwarding
''' parameters round-trip through the start-up's reading of "Hop Delay", and a network parameter
''' request that cannot be read is refused with a reason.
''' </summary>
Public Class SiteTests
    Implements IDisposable

    Private ReadOnly strFolder As String

    ''' <summary>
    ''' An ini file of its own in a temp folder, as SettingsTests sets one up.
    ''' </summary>
    Public Sub New()
        strFolder = Path.Combine(Path.GetTempPath(), "RMSRelaySite" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(strFolder)
        Dim strIniFile As String = strFolder & "RMS Relay.ini"
        If Not strIniFile.Contains(":\") Then strIniFile = strIniFile.Replace("/", "\")

        RMS_Relay.Globals.objINIFile = New INIFile(strIniFile, True, False)
        RMS_Relay.Globals.strExecutionDirectory = strFolder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RMS_Relay.Globals.objINIFile = Nothing
        Try
            Directory.Delete(strFolder, True)
        Catch
        End Try
    End Sub

    <Fact>
    Public Sub NoRegistrationKeyPasses()
        ' No key on file: not authorized by key (0), the other checks decide.
        Assert.Equal(0, RMS_Relay.Globals.CheckLocalAuthorization("N0CALL"))

        ' Whatever is typed as a key is not correct (-1); nothing gives 1.
        For Each strKey As String In {"1234-5678", "N0CALL", RMS_Relay.Globals.GenerateHash("N0CALL RMS Relay")}
            RMS_Relay.Globals.objINIFile.WriteString("Properties", "Registration Key", strKey)
            Assert.Equal(-1, RMS_Relay.Globals.CheckLocalAuthorization("N0CALL"))
        Next

        ' The record written after a licence-server acceptance is not accepted from the ini alone.
        RMS_Relay.Globals.objINIFile.WriteString("Properties", "Auth Check", RMS_Relay.Globals.GenerateHash("N0CALL RMS Relay"))
        Assert.False(RMS_Relay.Globals.CheckStoredAuthorization("N0CALL"))
    End Sub

    <Fact>
    Public Sub HopDelayIsReadBackByTheStartup()
        RMS_Relay.Globals.intHopDelayExtra = 45
        RMS_Relay.Globals.blnRadioOnlyEndpoint = True
        RMS_Relay.Globals.blnNoCMSForwarding = False
        ' Saved as DialogRadioForwardingControl saves it.
        RMS_Relay.Globals.objINIFile.WriteString("Properties", "Hop Delay", RMS_Relay.Globals.MakeForwardingParameters())

        RMS_Relay.Globals.intHopDelayExtra = 0
        RMS_Relay.Globals.blnRadioOnlyEndpoint = False
        RMS_Relay.Globals.blnNoCMSForwarding = True

        ' Read as tmrStartup_Tick (Main.StartupTick.vb) reads it: the delay first, then the three fields.
        RMS_Relay.Globals.intHopDelayExtra = CInt(Val(RMS_Relay.Globals.objINIFile.GetString("Properties", "Hop Delay", "0")))
        Dim strHopDelay As String = RMS_Relay.Globals.objINIFile.GetString("Properties", "Hop Delay", "")
        Dim strDelay() As String = strHopDelay.Split(";")
        Assert.True(strDelay.Count >= 3)
        RMS_Relay.Globals.intHopDelayExtra = Convert.ToInt32(strDelay(0))
        RMS_Relay.Globals.blnRadioOnlyEndpoint = Convert.ToBoolean(strDelay(1))
        RMS_Relay.Globals.blnNoCMSForwarding = Convert.ToBoolean(strDelay(2))

        Assert.Equal(45, RMS_Relay.Globals.intHopDelayExtra)
        Assert.True(RMS_Relay.Globals.blnRadioOnlyEndpoint)
        Assert.False(RMS_Relay.Globals.blnNoCMSForwarding)
    End Sub

    <Fact>
    Public Sub UnreadableNetworkRequestIsRefused()
        Dim strCallsign As String = "", strCodes As String = "", strChannelHash As String = "", strMPSHash As String = ""
        Dim strNetParamHash As String = "", strVersionHash As String = "", strSiteCallsign As String = ""
        Dim strPasswordHash As String = "", strChallenge As String = "", strGroupHash As String = ""

        Assert.NotEqual("", RMS_Relay.Globals.ParseNetworkParameterRequest("not a station report", strCallsign, strCodes, strChannelHash, strMPSHash,
                                                                 strNetParamHash, strVersionHash, strSiteCallsign, strPasswordHash, strChallenge, strGroupHash))

        ' A report without a callsign is refused; with one, its values are read.
        Dim objXml As New XMLlib.XMLclass
        objXml.BeginRecord(2)
        objXml.BeginBlock("rms_site_parameters")
        objXml.BeginBlock("misc")
        objXml.AddElement("service_codes", "PUBLIC")
        objXml.EndBlock()
        objXml.EndBlock()
        Assert.Equal("The network parameter request has no callsign",
                     RMS_Relay.Globals.ParseNetworkParameterRequest(objXml.EndRecord(), strCallsign, strCodes, strChannelHash, strMPSHash,
                                                          strNetParamHash, strVersionHash, strSiteCallsign, strPasswordHash, strChallenge, strGroupHash))

        objXml = New XMLlib.XMLclass
        objXml.BeginRecord(2)
        objXml.BeginBlock("rms_site_parameters")
        objXml.BeginBlock("misc")
        objXml.AddElement("callsign", "N0CALL")
        objXml.AddElement("service_codes", "PUBLIC")
        objXml.AddElement("pw_challenge", "ABCDEF")
        objXml.EndBlock()
        objXml.EndBlock()
        Assert.Equal("", RMS_Relay.Globals.ParseNetworkParameterRequest(objXml.EndRecord(), strCallsign, strCodes, strChannelHash, strMPSHash,
                                                              strNetParamHash, strVersionHash, strSiteCallsign, strPasswordHash, strChallenge, strGroupHash))
        Assert.Equal("N0CALL", strCallsign)
        Assert.Equal("N0CALL", strSiteCallsign)
        Assert.Equal("PUBLIC", strCodes)
        Assert.Equal("ABCDEF", strChallenge)
    End Sub

End Class
