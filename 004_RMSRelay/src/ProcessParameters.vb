' Reads an XML parameter report sent by an RMS site and records it through either the SQL database
' object or the Winlink interop object, depending on UseSQLdatabase. ProcessXMLfile is the public
' entry point. It parses the text and pulls the misc section into its ByRef outputs. It then
' passes the same top element to the relay, Trimode, packet, network and event handlers in that
' fixed order. A handler result starting with "Warning:" lets processing continue, while any other
' non-empty result stops the run and becomes the return value. On the SQL path the handlers run
' between StartTransactions and EndTransactions, and routing-library updates are serialized on
' objPropagationLock; with Option Compare Text, the = and <> string tests here compare as text.
Option Compare Text

Imports WinlinkInterop

''' <summary>
''' Declares no fields; every method works from its arguments and from objects declared outside this
''' class, such as objSQLdatabase, objWL2KInterop, objRouting and objPropagationLock.
''' </summary>
Public Class ProcessParameters

    ''' <summary>
    ''' Returns an empty string on full success, the text of the first hard error, or otherwise the
    ''' most recent "Warning:" text. The ByRef hash, challenge and flag outputs come from the misc
    ''' section. strServiceCodes is an exception: it is later overwritten by the rms_relay section's
    ''' service_codes when ProcessRMSRelayParameters runs.
    ''' </summary>
    Public Function ProcessXMLfile(ByVal strXml As String, ByRef strServiceCodes As String, ByRef strChannelHash As String, ByRef strMPSHash As String, ByRef strNetParamHash As String, ByRef strProgramVerHash As String, ByRef strPasswordHash As String, ByRef strPasswordsHashcodeHash As String, ByRef strPasswordChallenge As String, ByRef strGroupAddressHash As String, ByRef blnSendNetworkUpdate As Boolean) As String
        Dim objXML As New XMLlib.XMLclass
        Dim objHead As XMLlib.XMLelement
        Dim strError As String = "", strErrorList As String = ""
        Dim strBaseCallsign As String = Nothing
        Dim strPassword As String = Nothing
        Dim strMiscDate As String = Nothing

        ' Cleared first so that a parse failure returns with the flag False; ProcessMiscParameters
        ' sets it from the XML only once the misc section is found.
        blnSendNetworkUpdate = False

        ' Get the top level element in the XML file
        objHead = objXML.Parse(strXml, True)
        ' A parse failure returns before any ByRef output other than the flag is written and
        ' before any transaction starts.
        If objHead Is Nothing Then Return "Error parsing XML file"

        ' Process miscellaneous parameters
        strError = ProcessMiscParameters(objHead, strBaseCallsign, strPassword, strMiscDate, strServiceCodes, strChannelHash, strMPSHash, strNetParamHash, strProgramVerHash, strPasswordHash, strPasswordsHashcodeHash, strPasswordChallenge, strGroupAddressHash, blnSendNetworkUpdate)
        If strError <> "" Then Return strError
        ' The callsign from misc, not the rms_relay base_callsign, is the one checked against the
        ' block list and passed to the transaction, Trimode, network and event steps.
        If strBaseCallsign = "" Then Return "XML file is missing base callsign of RMS"
        If objWL2KInterop.BlockedCallsign(strBaseCallsign) Then Return "Cannot register RMS parameters because callsign has been blocked: " & strBaseCallsign

        ' Start database transactions
        If UseSQLdatabase() Then objSQLdatabase.StartTransactions(strBaseCallsign, strMiscDate)

        ' Process RMS Relay parameters
        strError = ProcessRMSRelayParameters(objHead, strServiceCodes)
        If strError <> "" Then
            If strError.StartsWith("Warning:") Then
                ' Only the latest warning is kept; a later warning from another handler replaces
                ' this text rather than being appended to it.
                strErrorList = strError
            Else
                If UseSQLdatabase() Then objSQLdatabase.EndTransactions()
                Return strError
            End If
        End If

        ' Process Trimode parameters
        strError = ProcessTrimodeParameters(objHead, strBaseCallsign)
        If strError <> "" Then
            If strError.StartsWith("Warning:") Then
                strErrorList = strError
            Else
                If UseSQLdatabase() Then objSQLdatabase.EndTransactions()
                Return strError
            End If
        End If

        ' Process packet parameters
        strError = ProcessPacketParameters(objHead)
        If strError <> "" Then
            If strError.StartsWith("Warning:") Then
                strErrorList = strError
            Else
                If UseSQLdatabase() Then objSQLdatabase.EndTransactions()
                Return strError
            End If
        End If

        ' Process network parameters
        strError = ProcessNetworkParameters(objHead, strBaseCallsign, strPassword)
        If strError <> "" Then
            If strError.StartsWith("Warning:") Then
                strErrorList = strError
            Else
                If UseSQLdatabase() Then objSQLdatabase.EndTransactions()
                Return strError
            End If
        End If

        ' Process events
        strError = ProcessEventParameters(objHead, strBaseCallsign)
        If strError <> "" Then
            If strError.StartsWith("Warning:") Then
                strErrorList = strError
            Else
                If UseSQLdatabase() Then objSQLdatabase.EndTransactions()
                Return strError
            End If
        End If

        ' End database transactions
        If UseSQLdatabase() Then objSQLdatabase.EndTransactions()

        Return strErrorList

    End Function

    ''' <summary>
    ''' Copies the misc fields into the ByRef outputs, using an empty string for any absent value
    ''' and False for request_network_update. A missing misc element is the only error this method
    ''' returns.
    ''' </summary>
    Private Function ProcessMiscParameters(objHead As XMLlib.XMLelement, ByRef strRMSBaseCallsign As String, ByRef strRemotePassword As String, ByRef strDateTime As String,
                  ByRef strServiceCodes As String, ByRef strChannelHash As String, ByRef strMPSHash As String, ByRef strNetParamHash As String, ByRef strProgramVerHash As String, ByRef strPasswordHash As String, ByRef strPasswordHashcodesHash As String, ByRef strPasswordChallenge As String, ByRef strGroupAddressHash As String, ByRef blnSendNetworkUpdate As Boolean) As String

        Dim objRMSservice As XMLlib.XMLelement

        objRMSservice = objHead.Find("misc")
        If objRMSservice Is Nothing Then Return "The XML file does not have a section for RMS Relay"
        strRMSBaseCallsign = objRMSservice.ValueOf("callsign", "")
        strRemotePassword = objRMSservice.ValueOf("password", "")
        strDateTime = objRMSservice.ValueOf("datetime", "")
        strServiceCodes = objRMSservice.ValueOf("service_codes", "")
        blnSendNetworkUpdate = objRMSservice.blnValueOf("request_network_update", False)
        strChannelHash = objRMSservice.ValueOf("channels_hash", "")
        strMPSHash = objRMSservice.ValueOf("mps_hash", "")
        strNetParamHash = objRMSservice.ValueOf("networkparameters_hash", "")
        strProgramVerHash = objRMSservice.ValueOf("program_versions_hash", "")
        strPasswordHash = objRMSservice.ValueOf("pw_hash", "")
        strPasswordHashcodesHash = objRMSservice.ValueOf("pw_hashcodes_hash", "")
        strPasswordChallenge = objRMSservice.ValueOf("pw_challenge", "")
        strGroupAddressHash = objRMSservice.ValueOf("ga_hash", "")

        Return ""

    End Function

    ''' <summary>
    ''' Returns an empty string whether or not an events section exists. Each child's value is
    ''' URL-decoded inside a Try whose empty Catch swallows any exception, so one bad event cannot
    ''' stop the loop.
    ''' </summary>
    Private Function ProcessEventParameters(objHead As XMLlib.XMLelement, ByRef strRMSBaseCallsign As String) As String

        Dim objEvents As XMLlib.XMLelement
        Dim objEvent As XMLlib.XMLelement

        objEvents = objHead.Find("events")
        If objEvents Is Nothing Then Return ""

        For Each objEvent In objEvents.Elements("")
            Try
                Dim strEvent As String = System.Web.HttpUtility.UrlDecode(objEvent.ValueOf("", ""))
            Catch
            End Try
        Next

        Return ""

    End Function

    ''' <summary>
    ''' base_callsign, service_codes, version and version_options are required, while grid_square
    ''' and password may be empty. The version report runs before the optional usage report, and the
    ''' first failure from either goes back to ProcessXMLfile as a hard error.
    ''' </summary>
    Private Function ProcessRMSRelayParameters(objHead As XMLlib.XMLelement, ByRef strServiceCodes As String) As String

        Dim objRMSservice As XMLlib.XMLelement
        Dim strErr As String
        Dim strBaseCallsign As String
        Dim strSiteGridSquare As String
        Dim strRemotePassword As String
        Dim strVersion As String
        Dim strOptions As String
        Dim strUsageReport As String

        ' Confirm that we can find the RMS Relay section
        objRMSservice = objHead.Find("rms_relay")
        If objRMSservice Is Nothing Then Return "The XML file does not have a section for RMS Relay"

        ' Retrieve the site callsign and verify that it is present
        strBaseCallsign = objRMSservice.ValueOf("base_callsign", "")
        If strBaseCallsign = "" Then Return "XML file is missing base callsign of RMS"

        ' Retrieve the gridsquare
        strSiteGridSquare = objRMSservice.ValueOf("grid_square", "")

        ' Retrieve the site service codes
        strServiceCodes = objRMSservice.ValueOf("service_codes", "")
        If strServiceCodes = "" Then Return "XML file is missing RMS Relay service codes"

        ' Retrieve the site password
        strRemotePassword = objRMSservice.ValueOf("password", "")

        ' Retrieve the RMS Relay version
        strVersion = objRMSservice.ValueOf("version", "")
        If strVersion = "" Then Return "XML file is missing RMS Relay version"

        ' Retrieve the RMS Relay options
        strOptions = objRMSservice.ValueOf("version_options", "")
        If strOptions = "" Then Return "XML file is missing RMS Relay option information"

        ' Report the RMS Relay version
        strErr = ReportRMSRelayVersion(strBaseCallsign, strRemotePassword, strVersion, strOptions, strServiceCodes, strSiteGridSquare)
        If strErr <> "" Then Return strErr

        ' Retrieve and report the RMS Relay usage statistics
        strUsageReport = objRMSservice.ValueOf("usage_report", "")
        ' Usage is reported only when a usage_report value is present; its absence is not an
        ' error.
        If strUsageReport <> "" Then
            strErr = ReportRMSRelayUsage(strBaseCallsign, strRemotePassword, strUsageReport)
            If strErr <> "" Then Return strErr
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Registration has to succeed before any channel is touched. On the SQL path PurgeChannels
    ''' runs once, ahead of the pactor, winmor and rp lists, which are posted in that order. The
    ''' first error from a list stops the lists after it.
    ''' </summary>
    Private Function ProcessTrimodeParameters(objHead As XMLlib.XMLelement, strCallsign As String) As String

        Dim objTrimode As XMLlib.XMLelement
        Dim strErr As String

        objTrimode = objHead.Find("trimode")
        If objTrimode Is Nothing Then Return "The XML file does not have a section for Trimode"

        strErr = ProcessTrimodeRegistration(objTrimode)
        If strErr <> "" Then Return strErr

        If UseSQLdatabase() Then objSQLdatabase.PurgeChannels(strCallsign)
        strErr = ProcessTrimodeChannels(objTrimode, "pactor_channels", strCallsign)
        If strErr <> "" Then Return strErr

        strErr = ProcessTrimodeChannels(objTrimode, "winmor_channels", strCallsign)
        If strErr <> "" Then Return strErr

        strErr = ProcessTrimodeChannels(objTrimode, "rp_channels", strCallsign)
        If strErr <> "" Then Return strErr

        Return ""

    End Function

    ''' <summary>
    ''' Requires base_callsign, email, sysop_name and password in the registration element and a
    ''' site_properties element. The address, phone, web and extra fields may be empty.
    ''' </summary>
    Private Function ProcessTrimodeRegistration(objTrimode As XMLlib.XMLelement) As String

        Dim objRegistration As XMLlib.XMLelement
        Dim objTrimodeProperties As XMLlib.XMLelement
        Dim strCallsign As String, strEmailAddress As String, strSysopName As String
        Dim strStreetAddress1 As String, strStreetAddress2 As String, strCity As String, strState As String, strCountry As String, strPostalCode As String
        Dim strPhoneNumber As String, strWebSite As String, strAdditionalData As String, strGridSquare As String
        Dim strVersion As String
        Dim strHashedPassword As String
        Dim strError As String

        ' Find the registration section
        objRegistration = objTrimode.Find("registration")
        If objRegistration Is Nothing Then Return "The XML file does not have a Trimode registration section"

        ' Read the registration parameters
        strCallsign = objRegistration.ValueOf("base_callsign", "")
        If strCallsign = "" Then Return "Trimode registration is missing the callsign"

        strEmailAddress = objRegistration.ValueOf("email", "")
        If strEmailAddress = "" Then Return "Trimode registration is missing Email address"

        strSysopName = objRegistration.ValueOf("sysop_name", "")
        If strSysopName = "" Then Return "Trimode registration is missing the sysop name"

        strStreetAddress1 = objRegistration.ValueOf("street_address_1", "")
        strStreetAddress2 = objRegistration.ValueOf("street_address_2", "")
        strCity = objRegistration.ValueOf("city", "")
        strState = objRegistration.ValueOf("state", "")
        strCountry = objRegistration.ValueOf("country", "")
        strPostalCode = objRegistration.ValueOf("postal_code", "")

        strPhoneNumber = objRegistration.ValueOf("phone_number", "")
        strWebSite = objRegistration.ValueOf("web_site", "")
        strAdditionalData = objRegistration.ValueOf("additional_data", "")

        strHashedPassword = objRegistration.ValueOf("password", "")
        If strHashedPassword = "" Then Return "Trimode registration is missing password"

        ' The password value is decrypted with the registration callsign as the second argument;
        ' an empty result is the only invalid case checked.
        Dim strPassword As String = DecryptString(strHashedPassword, strCallsign)
        If strPassword = "" Then Return "Trimode registration password is not valid"

        ' Find the site properties section which has the gridsquare in it
        objTrimodeProperties = objTrimode.Find("site_properties")
        If objTrimodeProperties Is Nothing Then Return "The XML file does not have a Trimode site properties section"
        strGridSquare = objTrimodeProperties.ValueOf("grid_square", "")
        strVersion = objTrimodeProperties.ValueOf("product_version", "")

        ' Register the sysop callsign
        If UseSQLdatabase() Then
            objSQLdatabase.RegisterSysopCallsign(strCallsign, strPassword, strCity, strAdditionalData, strCountry, strEmailAddress, strGridSquare, strPhoneNumber, strPostalCode, strState, strStreetAddress1, strStreetAddress2, strSysopName, strWebSite)
        Else
            strError = objWL2KInterop.RegisterSysopCallsign(strCallsign, strPassword, strCity, strAdditionalData, strCountry, strEmailAddress, strGridSquare, strPhoneNumber, strPostalCode, strState, strStreetAddress1, strStreetAddress2, strSysopName, strWebSite)
            If strError <> "" Then Return strError
        End If


        ' Report the program version
        strError = ReportTrimodeVersion(strCallsign, strVersion, "")
        If strError <> "" Then Return strError

        Return ""

    End Function


    ''' <summary>
    ''' A missing list element returns an empty string, so any of the three channel lists may be
    ''' absent. Each child is posted with fixed placeholder defaults for absent values, such as
    ''' "XXXXXX" for the callsign, "19" for the mode and "00-23" for the hours.
    ''' </summary>
    Private Function ProcessTrimodeChannels(objTrimode As XMLlib.XMLelement, strChannelType As String, strRMSBaseCallsign As String) As String

        Dim objPactorChannels As XMLlib.XMLelement
        Dim objPactorChannel As XMLlib.XMLelement
        Dim strError As String

        objPactorChannels = objTrimode.Find(strChannelType)
        If objPactorChannels Is Nothing Then Return ""
        For Each objPactorChannel In objPactorChannels.Elements("")
            Dim strCallsign As String = objPactorChannel.ValueOf("callsign", "XXXXXX")
            Dim strServiceCode As String = objPactorChannel.ValueOf("service_code", "UNKNOWN")
            Dim strGridSquare As String = objPactorChannel.ValueOf("grid_square", "XXXXXX")
            Dim strMode As String = objPactorChannel.ValueOf("mode", "19")
            Dim strFrequency As String = objPactorChannel.ValueOf("frequency", "0000000")
            Dim strHours As String = objPactorChannel.ValueOf("hours", "00-23")
            Dim intMode As Integer = 0
            Dim intFrequency As Integer = 0

            ' A non-numeric mode or frequency leaves 0, and the channel is still posted. A numeric
            ' string outside the Integer range makes CInt throw, and that exception is not caught
            ' in this method.
            If IsNumeric(strMode) Then intMode = CInt(strMode)
            If IsNumeric(strFrequency) Then intFrequency = CInt(strFrequency)

            ' Frequency is logged in thousands with two decimals: 14105000 logs as Freq=14105.00,
            ' and the default "0000000" logs as Freq=0.00.
            RoutingLog("Register RMS channel " & strCallsign & " Freq=" & (intFrequency / 1000).ToString("0.00") & " Mode=" & intMode.ToString, False)

            ' The SQL path gets "600" as text and only logs a failure before going on to the next
            ' channel. The interop path gets 600 as an integer and returns on the first failure,
            ' so later channels in the list are not posted.
            If UseSQLdatabase() Then
                strError = objSQLdatabase.PostGatewayChannelRecord(strRMSBaseCallsign, strCallsign, strGridSquare, intFrequency, intMode, "600", 100, 25, 0, 0, strHours, strServiceCode)
                If strError <> "" Then RoutingLog("Error reporting Trimode channel " & strCallsign & ": " & strError, False)
            Else
                strError = objWL2KInterop.PostGatewayChannelRecord(strRMSBaseCallsign, strCallsign, strGridSquare, intFrequency, intMode, 600, 100, 25, 0, 0, strHours, strServiceCode)
                If strError <> "" Then Return "Error reporting Trimode channel " & strCallsign & ": " & strError
            End If

        Next

        Return ""

    End Function

    ''' <summary>
    ''' Handles the packet_channels section of the top element. Every path returns an empty string:
    ''' an absent or incomplete section is skipped, and each channel's error is written to the
    ''' routing log.
    ''' </summary>
    Private Function ProcessPacketParameters(objTrimode As XMLlib.XMLelement) As String

        Dim objPacketChannels As XMLlib.XMLelement
        Dim objChannelList As XMLlib.XMLelement
        Dim objPacketChannel As XMLlib.XMLelement
        Dim strRMSCallsign As String
        Dim strRMSGridSquare As String
        Dim strRMSServiceCode As String

        objPacketChannels = objTrimode.Find("packet_channels")
        If objPacketChannels Is Nothing Then Return ""
        strRMSCallsign = objPacketChannels.ValueOf("rms_callsign", "")
        strRMSGridSquare = objPacketChannels.ValueOf("rms_gridsquare", "")
        strRMSServiceCode = objPacketChannels.ValueOf("rms_service_code", "")
        ' All three site values are required; if any is empty, the whole packet section is skipped
        ' without a message.
        If strRMSCallsign = "" Or strRMSGridSquare = "" Or strRMSServiceCode = "" Then Return ""
        objChannelList = objPacketChannels.Find("channels")
        If objChannelList Is Nothing Then Return ""
        For Each objPacketChannel In objChannelList.Elements("")
            Dim strError As String = ProcessPacketChannel(objPacketChannel, strRMSCallsign, strRMSGridSquare, strRMSServiceCode)
            ' Per-channel failures are logged and never returned, so one bad channel does not stop
            ' the others.
            If strError <> "" Then RoutingLog(strError, False)
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Posts one packet channel under the site callsign. The grid square and service code always
    ''' come from the parent section rather than from the channel element.
    ''' </summary>
    Private Function ProcessPacketChannel(objChan As XMLlib.XMLelement, strRMSCallsign As String, strRMSGridSquare As String, strRMSServiceCode As String) As String

        Dim intMode As Integer
        Dim intBaudRate As Integer
        Dim intFrequency As Integer
        Dim strCallsign As String
        Dim strFrequency As String
        Dim strBaudRate As String
        Dim strError As String
        Dim strMode As String


        strCallsign = objChan.ValueOf("callsign", "")
        strFrequency = objChan.ValueOf("frequency", "")
        strBaudRate = objChan.ValueOf("baud_rate", "")
        strMode = objChan.ValueOf("mode", "")
        ' A missing field or an unparsable baud rate or mode drops the channel by returning an
        ' empty string. In that case the caller logs nothing for it.
        If strCallsign = "" Or strFrequency = "" Or strBaudRate = "" Or strMode = "" Then Return ""
        If Not Integer.TryParse(strBaudRate, intBaudRate) Then Return ""

        ' Check to see if this is a HF MARS callsign
        Dim blnIsMARSCallsign As Boolean = objWL2KInterop.IsValidMARSCallsign(strCallsign)

        ' Determine the mode of the user's channel
        If Not Integer.TryParse(strMode, intMode) Then Return ""
        intFrequency = 0
        ' A non-numeric frequency is posted as 0 rather than rejected, unlike mode and baud rate,
        ' which must parse.
        If IsNumeric(strFrequency) Then intFrequency = CInt(strFrequency)

        ' For example, frequency 144930000 with baud_rate "1200" logs Freq=144930.00 and Baud
        ' rate=1200, with the baud shown as the original text.
        RoutingLog("Register RMS packet channel " & strCallsign & " Freq=" & (intFrequency / 1000).ToString("0.00") & " Mode=" & intMode.ToString & " Baud rate=" & strBaudRate, False)

        ' The hours are fixed at "00-23". The baud rate goes to the SQL object as its original
        ' text and to the interop object as the parsed integer.
        If UseSQLdatabase() Then
            strError = objSQLdatabase.PostGatewayChannelRecord(strRMSCallsign, strCallsign, strRMSGridSquare, intFrequency, intMode, strBaudRate, 100, 25, 0, 0, "00-23", strRMSServiceCode)
        Else
            strError = objWL2KInterop.PostGatewayChannelRecord(strRMSCallsign, strCallsign, strRMSGridSquare, intFrequency, intMode, intBaudRate, 100, 25, 0, 0, "00-23", strRMSServiceCode)
        End If

        ' Inform the winlink system
        If strError <> "" Then Return "Error reporting packet channel for " & strCallsign & ": " & strError

        Return ""

    End Function

    ''' <summary>
    ''' Writes each network parameter into the routing library while holding objPropagationLock.
    ''' Once the section and objRouting are present it returns an empty string.
    ''' </summary>
    Private Function ProcessNetworkParameters(objHead As XMLlib.XMLelement, strRMSBaseCallsign As String, strRemotePassword As String) As String

        Dim strHopDelay As String
        Dim strAllowedFreq As String
        Dim strExcludedFreq As String
        Dim strP3Frequencies As String
        Dim strExcludedNodes As String
        Dim strMinRequiredPath As String
        Dim strPropOverride As String
        Dim objNetParams As XMLlib.XMLelement
        Dim strForwardingHours As String
        Dim strCoLocatedRMS As String

        objNetParams = objHead.Find("network_parameters")
        If objNetParams Is Nothing Then Return "The XML file does not have a section for network parameters"
        ' Checked before taking the lock, so a missing routing library never blocks other threads
        ' waiting on objPropagationLock.
        If objRouting Is Nothing Then Return "Cannot register network parameters because we do not have access to routing library"

        ' Need to lock the propagation calculations because storing new parameters into the routing library forces
        ' a recalculation of propagation.  This is a timing-consuming process, so we don't want to have more than one
        ' thread doing a propagation calculation at the same time.
        SyncLock objPropagationLock

            ' Extract the hop delay value
            strHopDelay = objNetParams.ValueOf("hopdelay", "")
            ' An empty hop delay becomes "0". The later parameters, such as min_required_path, are
            ' passed on as empty strings when absent.
            If strHopDelay = "" Then strHopDelay = "0"
            objRouting.SetNetworkParameter(strRMSBaseCallsign, strPassword, "HopDelay", strHopDelay)

            ' Extract the allowed frequency parameter
            strAllowedFreq = objNetParams.ValueOf("allowed_frequencies", "")
            objRouting.RegisterAllowedFrequencies(strRMSBaseCallsign, strPassword, strAllowedFreq)

            ' Extract the excluded frequency parameter
            strExcludedFreq = objNetParams.ValueOf("excluded_frequencies", "")
            objRouting.RegisterExcludedFrequencies(strRMSBaseCallsign, strPassword, strExcludedFreq)

            ' Extract the P3 frequency parameter
            strP3Frequencies = objNetParams.ValueOf("p3_frequencies", "")
            ' P3 frequencies are registered only when present, whereas the allowed and excluded
            ' lists above are registered even when empty.
            If strP3Frequencies <> "" Then
                objRouting.RegisterP3Frequencies(strRMSBaseCallsign, strPassword, strP3Frequencies)
            End If

            ' Extract the excluded nodes
            strExcludedNodes = objNetParams.ValueOf("excluded_rms", "")
            objRouting.RegisterExcludedRMS(strRMSBaseCallsign, strRemotePassword, strExcludedNodes)

            ' Extract the minimum required path
            strMinRequiredPath = objNetParams.ValueOf("min_required_path", "")
            objRouting.SetNetworkParameter(strRMSBaseCallsign, strRemotePassword, "MinReqPath", strMinRequiredPath)

            ' Extract the path override
            strPropOverride = objNetParams.ValueOf("propagation_override", "")
            objRouting.SetNetworkParameter(strRMSBaseCallsign, strRemotePassword, "PropOverride", strPropOverride)

            ' Extract the forwarding hours
            strForwardingHours = objNetParams.ValueOf("forwarding_hours", "111111111111111111111111")
            ' An absent forwarding_hours value becomes a string of twenty-four "1" characters; a
            ' value that is present is passed through unchanged.
            objRouting.SetNetworkParameter(strRMSBaseCallsign, strRemotePassword, "ForwardingHours", strForwardingHours)

            ' Extract the co-located RMS list
            strCoLocatedRMS = objNetParams.ValueOf("colocated_rms", "")
            objRouting.SetNetworkParameter(strRMSBaseCallsign, strRemotePassword, "CoLocatedRMS", strCoLocatedRMS)

        End SyncLock

        Return ""

    End Function

    ''' <summary>
    ''' The SQL registration runs first, whatever blnSendToCMS or connectivity say. Only when
    ''' blnSendToCMS is set does the method need an Internet connection, and lacking one is the only
    ''' error it returns.
    ''' </summary>
    Private Function ReportRMSRelayVersion(ByVal strCallsign As String, ByVal strRemotePassword As String, ByVal strVersion As String, ByVal strOptions As String, ByVal strSiteServiceCodes As String, ByVal strSiteGridSquare As String) As String

        Dim strError As String

        If UseSQLdatabase() Then objSQLdatabase.RegisterRMSRelay(strCallsign, strVersion, strOptions, strSiteServiceCodes, strSiteGridSquare)


        ' Report the RMS Relay version only if we are an active node.
        If Not blnSendToCMS Then Return ""
        If Not InternetAvailable(15) Then Return "Cannot report RMS Relay information, because we do not have an Internet connection"

        ' Register the site with the propagation library
        If objRouting IsNot Nothing Then
            ' Shares objPropagationLock with ProcessNetworkParameters, so a relay registration and
            ' a network-parameter update never run in the routing library at the same time.
            SyncLock objPropagationLock
                objRouting.RegisterRMSRelay(strCallsign, strRemotePassword, strVersion, strOptions, strSiteServiceCodes, strSiteGridSquare)
            End SyncLock
        End If

        ' Reached only when blnSendToCMS is set and the connection check passed; the method then
        ' returns an empty string.
        strError = objWL2KInterop.PostVersionRecord(strCallsign, Application.ProductName, strVersion, strOptions)

        Return ""

    End Function

    ''' <summary>
    ''' Connectivity is checked before the credentials, so a site with no password reports the
    ''' connection message when offline. PostUsageRecord's result is returned unchanged and becomes
    ''' a hard error in ProcessXMLfile.
    ''' </summary>
    Private Function ReportRMSRelayUsage(ByVal strCallsign As String, ByVal strPassword As String, ByVal strUsageRecord As String) As String

        Dim strError As String

        If Not InternetAvailable(15) Then Return "Cannot report RMS Relay usage information, because we do not have an Internet connection"

        If strCallsign = "" Or strPassword = "" Then Return "Cannot report RMS Relay usage information, because the site callsign or password is missing."

        strError = objWL2KInterop.PostUsageRecord(strCallsign, strPassword, "RMSRelayUsage", strUsageRecord)

        Return strError

    End Function

    ''' <summary>
    ''' Uses the SQL object when enabled, otherwise the interop object only if InternetAvailable(15)
    ''' succeeds. Every path returns an empty string.
    ''' </summary>
    Private Function ReportTrimodeVersion(ByVal strCallsign As String, ByVal strVersion As String, Optional strOptions As String = "") As String

        If UseSQLdatabase() Then
            objSQLdatabase.PostVersionRecord(strCallsign, "RMS Trimode", strVersion, strOptions)

        ElseIf InternetAvailable(15) Then
            Dim strError As String
            strError = objWL2KInterop.PostVersionRecord(strCallsign, "RMS Trimode", strVersion, strOptions)
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Returns the smallest listed mode whose rate is at or above intBaud: 3000 gives Mode4800 and
    ''' 9600 gives Mode9600. Zero, negative values and anything above 38400 give Mode1200.
    ''' </summary>
    Private Function GetPacketModeEnum(intBaud As Integer) As WinlinkInterop.Enumerations.WL2KOperatingMode

        If intBaud <= 1200 Then
            Return WinlinkInterop.Enumerations.WL2KOperatingMode.Mode1200
        ElseIf intBaud <= 2400 Then
            Return WinlinkInterop.Enumerations.WL2KOperatingMode.Mode2400
        ElseIf intBaud <= 4800 Then
            Return WinlinkInterop.Enumerations.WL2KOperatingMode.Mode4800
        ElseIf intBaud <= 9600 Then
            Return WinlinkInterop.Enumerations.WL2KOperatingMode.Mode9600
        ElseIf intBaud <= 19200 Then
            Return WinlinkInterop.Enumerations.WL2KOperatingMode.Mode19200
        ElseIf intBaud <= 38400 Then
            Return WinlinkInterop.Enumerations.WL2KOperatingMode.Mode38400
        Else
            Return WinlinkInterop.Enumerations.WL2KOperatingMode.Mode1200
        End If

    End Function

End Class
