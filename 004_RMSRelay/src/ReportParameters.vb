' Builds the XML configuration report as one record holding a single rms_site_parameters block,
' drawn from the relay's global settings, the Trimode and packet INI files, frequency list files
' in the data directory and pending events. PackageParameters opens the record and outer block,
' then calls the packaging helpers in a fixed order, each appending its own nested block to the
' shared XMLclass buffer. A nonempty string from any helper aborts the report and is handed back
' through strError. Option Compare Text makes every = and <> string comparison in this file
' case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Web
Imports Tortatra
Imports XMLlib

Public Class ReportParameters

    ''' <summary>
    ''' Returns the finished record text, or "" with strError set when a helper fails. Of the
    ''' helpers called, only the Trimode and network packagers can return an error; the others
    ''' always return "". On an early return the partly built buffer is simply dropped.
    ''' </summary>
    Public Function PackageParameters(blnRequestNetworkUpdate As Boolean, ByRef strError As String) As String

        'This routine packages parameters from the RMS Relay and Trimode and Packet INI files and the local database
        'into an XML-encoded report for uploading to the Tortatra server.

        'First, flush the XML buffers to start with a clean buffer
        Dim objXml = New XMLclass
        ' One timestamp is taken and passed to both the misc and RMS Relay blocks so they carry
        ' the same time.
        Dim strDate As String

        strError = ""

        'First have the XML blocks build XML records into the buffer
        objXml.BeginRecord(2)

        'Begin the RMS site parameters XML block
        objXml.BeginBlock("rms_site_parameters", "", "")

        'Miscellaneous parameters
        strDate = Globals.FormatNetTime()
        strError = PackMiscParam(objXml, strDate, blnRequestNetworkUpdate)
        If strError <> "" Then Return ""

        'Package RMS Relay parameters
        strError = PackageRMSRelayParameters(objXml, strDate)
        If strError <> "" Then Return ""

        'Package Trimode parameters
        strError = PackageTrimodeParameters(objXml)
        If strError <> "" Then Return ""

        'Package Packet parameters
        strError = PackagePacketParameters(objXml)
        If strError <> "" Then Return ""

        'Package network parameters
        strError = PackageNetworkParameters(objXml)
        If strError <> "" Then Return ""

        ' Events come last, after all configuration blocks, and this step consumes the pending
        ' events file.
        strError = PackageEvents(objXml)
        If strError <> "" Then Return ""

        'End the block to terminate the XML
        objXml.EndBlock()

        'End the record to wrap up the contents buffer
        Return objXml.EndRecord()

    End Function

    ''' <summary>
    ''' Writes the misc block. The hash and challenge elements are only added when a network update
    ''' is requested, presumably so the receiver can compare them with its own copies of those data
    ''' sets.
    ''' </summary>
    Private Function PackMiscParam(objXml As XMLclass, strDate As String, blnRequestNetworkUpdate As Boolean) As String

        objXml.BeginBlock("misc", "", "")

        objXml.AddElement("file_version", "1.0")
        objXml.AddElement("datetime", strDate)
        objXml.AddElement("callsign", strBaseCallsign)
        objXml.AddElement("service_codes", strServiceCodes)
        objXml.AddElement("grid_square", strGridSquare)
        objXml.AddElement("rms_relay_version", Application.ProductVersion)
        objXml.AddElement("rms_relay_options", GetRmsRelayOptions(False))
        objXml.AddElement("request_network_update", blnRequestNetworkUpdate.ToString)
        If blnRequestNetworkUpdate Then
            objXml.AddElement("channels_hash", objRouting.GetDataHash("AllChannels.dat", ""))
            objXml.AddElement("mps_hash", objRouting.GetDataHash("MPS.txt", ""))
            objXml.AddElement("networkparameters_hash", objRouting.GetDataHash("NetworkParameters.dat", ""))
            objXml.AddElement("program_versions_hash", objRouting.GetDataHash("ProgramVersions.dat", ""))
            objXml.AddElement("pw_hashcodes_hash", objLocalDatabase.GetPasswordHashcodesHash())
            objXml.AddElement("pw_challenge", strCurrentChallenge)
            objXml.AddElement("ga_hash", objLocalDatabase.GetGetGroupAddressHash())
        End If

        objXml.EndBlock()

        Return ""

    End Function
    ''' <summary>
    ''' Moves every line of the pending events file into an events block, one evt element per line.
    ''' The file is read and deleted under objMessageTraceFileLock so nothing can be added between
    ''' the two steps and lost. Any failure is swallowed: if the read fails, the file stays for the
    ''' next report and no events block is written.
    ''' </summary>
    Private Function PackageEvents(objXml As XMLclass) As String
        SyncLock objMessageTraceFileLock
            If File.Exists(strDataDirectory & "PendingEvents.dat") Then
                Try
                    Dim strLines() = File.ReadAllLines(strDataDirectory & "PendingEvents.dat")
                    File.Delete(strDataDirectory & "PendingEvents.dat")

                    objXml.BeginBlock("events", "", "")


                    For Each strLine In strLines
                        ' URL-encoding turns each raw line into text with no markup characters,
                        ' for example a space becomes "+" and "<" becomes "%3c".
                        Dim urlString = HttpUtility.UrlEncode(strLine)
                        objXml.AddElement("evt", urlString)
                    Next

                    objXml.EndBlock()
                Catch ex As Exception
                End Try
            End If
        End SyncLock

        Return ""
    End Function
    ''' <summary>
    ''' Writes the rms_relay block from global settings, the main INI file and the usage statistics.
    ''' </summary>
    Private Function PackageRMSRelayParameters(objXml As XMLclass, strDate As String) As String

        Dim strValue As String

        Dim strSection As New StringBuilder

        objXml.BeginBlock("rms_relay", "", "")

        objXml.AddElement("base_callsign", strBaseCallsign)
        objXml.AddElement("site_callsign", strSiteCallsign)
        objXml.AddElement("password", strPassword)
        objXml.AddElement("grid_square", strGridSquare)

        'Now encrypt the password
        strValue = objINIFile.GetString("Properties", "Password", "")
        ' The INI password is encrypted with the base callsign as the key before it is added.
        strValue = EncryptString(strValue, strBaseCallsign)
        objXml.AddElement("password", strValue)

        'Now read all other parameters

        strValue = objINIFile.GetString("Properties", "ServiceCodes", "")
        objXml.AddElement("service_codes", strValue)

        Dim intValue = objINIFile.GetInteger("Properties", "OperatingMode", 0)
        objXml.AddElement("operating_mode", intValue.ToString)

        strValue = objINIFile.GetString("Properties", "RadioNetwork", "")
        objXml.AddElement("radio_network", strValue)

        strValue = objINIFile.GetString("Properties", "Automatic operation", "")
        objXml.AddElement("automatic_operation", strValue)

        objXml.AddElement("version", Application.ProductVersion)
        objXml.AddElement("version_options", GetRmsRelayOptions(False))
        objXml.AddElement("usage_report", objUsageStats.MakeUsageRecord(True))

        objXml.EndBlock()

        Return ""

    End Function

    ''' <summary>
    ''' Writes the network_parameters block. Each list file that cannot be read is treated as empty,
    ''' while an error while reformatting a list stops this method and returns a message naming that
    ''' list.
    ''' </summary>
    Private Function PackageNetworkParameters(objXml As XMLclass) As String

        'This routine reads the network parameters and
        'packages them as a network parameters object to be included in a config report

        Dim strAllowedFrequencies As String
        Dim strExcludedFrequencies As String
        Dim strP3P4Frequencies As String
        Dim strExcludedRMS As String

        objXml.BeginBlock("network_parameters", "", "")

        'Write forwarding parameters to XML 
        Dim strForwardingParameters = MakeForwardingParameters()
        objXml.AddElement("hopdelay", strForwardingParameters)

        'Read Allowed Frequencies
        Try
            strAllowedFrequencies = File.ReadAllText(strDataDirectory & "AllowedFrequencies.txt")
        Catch ex As Exception
            strAllowedFrequencies = ""
        End Try
        Try
            'Replace carriage returns with semicolons
            strAllowedFrequencies = TrimBlankLines(strAllowedFrequencies)
            strAllowedFrequencies = strAllowedFrequencies.Replace(vbCr, ";").Replace(vbLf, "")
            ' The loop is needed because one Replace pass turns ";;;" into ";;", so runs of three
            ' or more semicolons take several passes.
            Do While strAllowedFrequencies.Contains(";;")
                strAllowedFrequencies = strAllowedFrequencies.Replace(";;", ";")   'Combine double semicolons to single
            Loop

            objXml.AddElement("allowed_frequencies", strAllowedFrequencies)

        Catch ex As Exception
            PackageNetworkParameters = "Error packaging allowed frequencies: " & ex.Message
            Exit Function
        End Try

        'Read Excluded Frequencies
        Try
            strExcludedFrequencies = File.ReadAllText(strDataDirectory & "ExcludedFrequencies.txt")
        Catch ex As Exception
            strExcludedFrequencies = ""
        End Try
        Try

            'Replace carriage returns with semicolons

            strExcludedFrequencies = TrimBlankLines(strExcludedFrequencies)

            strExcludedFrequencies = strExcludedFrequencies.Replace(vbCr, ";").Replace(vbLf, "")

            Do While strExcludedFrequencies.Contains(";;")
                strExcludedFrequencies = strExcludedFrequencies.Replace(";;", ";")   'Combine double semicolons to single
            Loop

            objXml.AddElement("excluded_frequencies", strExcludedFrequencies)

        Catch ex As Exception
            PackageNetworkParameters = "Error packaging excluded frequencies: " & ex.Message
            Exit Function
        End Try

        'Read Pactor 3/4 protocol frequencies
        Try
            strP3P4Frequencies = File.ReadAllText(strDataDirectory & "P3P4Frequencies.txt")
        Catch ex As Exception
            strP3P4Frequencies = ""
        End Try
        Try

            'Replace carriage returns with semicolons
            strP3P4Frequencies = TrimBlankLines(strP3P4Frequencies)
            strP3P4Frequencies = strP3P4Frequencies.Replace(vbCr, ";").Replace(vbLf, "")

            Do While strP3P4Frequencies.Contains(";;")
                strP3P4Frequencies = strP3P4Frequencies.Replace(";;", ";")   'Combine double semicolons to single
            Loop

            objXml.AddElement("p3_frequencies", strP3P4Frequencies)

        Catch ex As Exception
            PackageNetworkParameters = "Error packaging Pactor 3/4 frequencies: " & ex.Message
            Exit Function
        End Try

        'Read Blocked RMS
        Try
            strExcludedRMS = File.ReadAllText(strDataDirectory & "BlockedRMS.txt")
        Catch ex As Exception
            strExcludedRMS = ""
        End Try
        Try
            'Replace carriage returns with semicolons

            strExcludedRMS = TrimBlankLines(strExcludedRMS)
            ' Unlike the three frequency lists, this list does not have repeated semicolons
            ' collapsed.
            strExcludedRMS = strExcludedRMS.Replace(vbCr, ";").Replace(vbLf, "")

            objXml.AddElement("excluded_rms", strExcludedRMS)

        Catch ex As Exception
            PackageNetworkParameters = "Error packaging blocked RMS: " & ex.Message
            Exit Function
        End Try

        objXml.AddElement("min_pactor_mode", intMinPactorLevel.ToString)
        objXml.AddElement("max_pactor_mode", intMaxPactorLevel.ToString)
        ' Quality and reliability travel together as "quality;reliability".
        objXml.AddElement("min_required_path", intMinPathQuality.ToString & ";" & intMinPathReliability.ToString)
        objXml.AddElement("propagation_override", strPropagationOverride)
        ' The forwarding_hours element is left out entirely when no hours are set.
        If strRadioForwardingHours <> "" Then
            objXml.AddElement("forwarding_hours", strRadioForwardingHours)
        End If
        'If colocated RMS are not enabled, indicate this
        'by forwarding a blank list so they get deleted

        If blnEnableCoLocatedRMS = True Then
            Dim strList As String = ""

            If blnEnableCoLocatedRMS Then
                For Each kvp In dicCoLocatedRMS
                    strList &= kvp.Value.strCallsign & ";"
                Next

            End If
            If strList.Length > 0 Then strList = strList.Substring(0, strList.Length - 1)

            objXml.AddElement("colocated_rms", strList)

        Else
            objXml.AddElement("colocated_rms", "")
        End If

        objXml.EndBlock()


        Return ""

    End Function

    ''' <summary>
    ''' Writes a packet_channels block holding a channels block for up to three channels: TNC ports
    ''' 1 and 2 and the Vara FM TNC. Nothing at all is written when the packet INI file is missing
    ''' or any of its three site fields is blank.
    ''' </summary>
    Private Function PackagePacketParameters(objXml As XMLclass) As String
        'Packages packet gateway parameters

        Dim strCall As String, strGrid As String, strSC As String
        Dim strChanCall As String, strFreq As String
        Dim strBaud As String
        Dim blnEnabled As Boolean
        Dim intMode As Integer

        Dim objPacketIniFile = OpenPacketIniFile("C:\RMS\RMS Packet\")
        If objPacketIniFile Is Nothing Then Return ""

        'Get the packet node info
        strCall = objPacketIniFile.GetString("Site Properties", "Base Callsign", "")
        strGrid = objPacketIniFile.GetString("Site Properties", "Default Grid Square", "")
        strSC = objPacketIniFile.GetString("Site Properties", "Service Designator", "")

        ' VB's Or does not short-circuit, but all three values are already read, so the result is
        ' the same.
        If strCall = "" Or strGrid = "" Or strSC = "" Then Return "" 'Reject if we can't fill in this data

        objXml.BeginBlock("packet_channels", "", "")

        objXml.AddElement("rms_callsign", strCall)
        objXml.AddElement("rms_gridsquare", strGrid)
        objXml.AddElement("rms_service_code", strSC)

        objXml.BeginBlock("channels", "", "")

        Dim strType = objPacketIniFile.GetString("TNC Properties", "TNC Type", "(None)")
        ' Ports 1 and 2 are skipped when no TNC type is set, but the Vara FM channel is checked
        ' either way.
        If strType <> "(None)" Then


            blnEnabled = objPacketIniFile.GetBoolean("Port 1 Properties", "Port Enabled", False)
            strChanCall = objPacketIniFile.GetString("Port 1 Properties", "Callsign", "")
            strFreq = objPacketIniFile.GetString("Port 1 Properties", "Frequency", "")
            strBaud = objPacketIniFile.GetString("Port 1 Properties", "On-Air Baud Rate", "")

            ' A port is written only when it is enabled and callsign, frequency and baud rate are
            ' all non-blank. A baud rate that is not a number makes Convert.ToInt32 throw, and no
            ' handler in this class catches it.
            If blnEnabled = True And strChanCall <> "" And strFreq <> "" And strBaud <> "" Then
                objXml.BeginBlock("channel", "", "")
                objXml.AddElement("callsign", strChanCall)
                objXml.AddElement("frequency", strFreq)
                objXml.AddElement("baud_rate", strBaud)

                intMode = GetPacketMode(Convert.ToInt32(strBaud))
                objXml.AddElement("mode", intMode.ToString)

                objXml.EndBlock()
            End If

            blnEnabled = objPacketIniFile.GetBoolean("Port 2 Properties", "Port Enabled", False)
            strChanCall = objPacketIniFile.GetString("Port 2 Properties", "Callsign", "")
            strFreq = objPacketIniFile.GetString("Port 2 Properties", "Frequency", "")
            strBaud = objPacketIniFile.GetString("Port 2 Properties", "On-Air Baud Rate", "")

            If blnEnabled = True And strChanCall <> "" And strFreq <> "" And strBaud <> "" Then
                objXml.BeginBlock("channel", "", "")
                objXml.AddElement("callsign", strChanCall)
                objXml.AddElement("frequency", strFreq)
                objXml.AddElement("baud_rate", strBaud)

                intMode = GetPacketMode(Convert.ToInt32(strBaud))
                objXml.AddElement("mode", intMode.ToString)

                objXml.EndBlock()
            End If

        End If

        strChanCall = objPacketIniFile.GetString("Vara FM TNC", "Callsign", "")
        strFreq = objPacketIniFile.GetString("Vara FM TNC", "Frequency", "")
        strBaud = objPacketIniFile.GetString("Vara FM TNC", "On-Air Baud Rate", "")

        If objPacketIniFile.GetBoolean("Vara FM TNC", "Enable Vara FM", False) = True And strChanCall <> "" And strFreq <> "" And strBaud <> "" Then

            objXml.BeginBlock("channel", "", "")
            objXml.AddElement("callsign", strChanCall)
            objXml.AddElement("frequency", strFreq)
            objXml.AddElement("baud_rate", strBaud)

            intMode = GetVaraFMMode(Convert.ToInt32(strBaud))
            objXml.AddElement("mode", intMode.ToString)

            objXml.EndBlock()
        End If

        ' The first EndBlock closes channels and the second closes packet_channels.
        objXml.EndBlock()

        objXml.EndBlock()


        Return ""

    End Function

    ''' <summary>
    ''' Writes the trimode block: registration details with an encrypted password, site properties,
    ''' mode flags, and then channel lists for each enabled mode. Returns an error message only when
    ''' the Trimode INI file cannot be opened.
    ''' </summary>
    Private Function PackageTrimodeParameters(objXml As XMLclass) As String

        'Packages Trimode parameters from the Trimode INI file

        Dim strValue As String

        Dim objTrimodeIniFile = OpenTrimodeIniFile(strTrimodeFolder, True)
        If objTrimodeIniFile Is Nothing Then
            Return "Unable to open Trimode.ini file in " & strTrimodeFolder
        End If

        Dim blnPactorEnabled = objTrimodeIniFile.GetBoolean("Pactor TNC", "Enabled", False)
        Dim blnRPEnabled = objTrimodeIniFile.GetBoolean("Robust PR TNC", "Enabled", False)
        Dim blnWinmorEnabled = objTrimodeIniFile.GetBoolean("Winmor TNC", "Enabled", False)
        Dim blnP4Enabled = objTrimodeIniFile.GetBoolean("Pactor TNC", "P4 Enabled", False)

        objXml.BeginBlock("trimode", "", "")

        'Begin the registration block
        objXml.BeginBlock("registration", "", "")

        Dim strCall = objTrimodeIniFile.GetString("Registration", "Base Callsign", "")
        objXml.AddElement("base_callsign", strCall)

        strValue = objTrimodeIniFile.GetString("Registration", "Email", "")
        objXml.AddElement("email", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "Sysop Name", "")
        objXml.AddElement("sysop_name", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "Street Address 1", "")
        objXml.AddElement("street_address_1", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "Street Address 2", "")
        objXml.AddElement("street_address_2", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "City", "")
        objXml.AddElement("city", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "State", "")
        objXml.AddElement("state", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "Country", "")
        objXml.AddElement("country", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "Postal Code", "")
        objXml.AddElement("postal_code", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "Phone Number", "")
        objXml.AddElement("phone_number", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "Web Site URL", "")
        objXml.AddElement("web_site", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "Additional Data", "")
        objXml.AddElement("additional_data", strValue)

        strValue = objTrimodeIniFile.GetString("Registration", "Password", "")
        strValue = EncryptString(strValue, strCall)
        objXml.AddElement("password", strValue)

        objXml.EndBlock()

        'Begin the site block
        objXml.BeginBlock("site_properties", "", "")

        strValue = objTrimodeIniFile.GetString("Main", "Product Version", "")
        objXml.AddElement("product_version", strValue)

        Dim strGridSquare = objTrimodeIniFile.GetString("Site Properties", "Grid Square", "")
        objXml.AddElement("grid_square", strGridSquare)

        strValue = objTrimodeIniFile.GetString("Site Properties", "Service Code", "")
        objXml.AddElement("service_code", strValue)

        strValue = objTrimodeIniFile.GetString("Site Properties", "Grid Square", "")
        objXml.AddElement("grid_square", strValue)

        objXml.EndBlock()

        ' When IsUSham is true for the base callsign, P4 is switched off both in the reported flag
        ' and in the mode codes given to each channel below.
        If IsUSham(strCall) Then blnP4Enabled = False

        objXml.BeginBlock("modes", "", "")
        objXml.AddElement("pactor_enabled", blnPactorEnabled.ToString)

        objXml.AddElement("winmor_enabled", blnWinmorEnabled.ToString)

        objXml.AddElement("rp_enabled", blnRPEnabled.ToString)

        objXml.AddElement("p4_enabled", blnP4Enabled.ToString)

        objXml.EndBlock()

        If blnPactorEnabled Then
            objXml.BeginBlock("pactor_channels", "", "")
            ' Channel slots 1 to 8 are scanned for each enabled mode, so a channel with several
            ' mode bits set appears under each matching mode block.
            For intIndex = 1 To 8
                PackageTrimodeChannel(12, intIndex, objXml, objTrimodeIniFile, blnP4Enabled, strGridSquare)
            Next
            objXml.EndBlock()
        End If

        If blnWinmorEnabled Then
            objXml.BeginBlock("winmor_channels", "", "")
            For intIndex = 1 To 8
                PackageTrimodeChannel(2, intIndex, objXml, objTrimodeIniFile, blnP4Enabled, strGridSquare)
            Next
            objXml.EndBlock()
        End If

        If blnRPEnabled Then
            objXml.BeginBlock("rp_channels", "", "")
            For intIndex = 1 To 8
                PackageTrimodeChannel(1, intIndex, objXml, objTrimodeIniFile, blnP4Enabled, strGridSquare)
            Next
            objXml.EndBlock()
        End If


        objXml.EndBlock()

        Return ""

    End Function

    ''' <summary>
    ''' Writes one channel block when the slot's mode bits match the requested type. The type codes
    ''' are 12 for Pactor, 2 for Winmor and 1 for Robust Packet; any other value writes nothing.
    ''' </summary>
    Private Sub PackageTrimodeChannel(intType As Integer, intChannelIndex As Integer, objXml As XMLclass,
                                      objTrimodeFile As INIFile, blnP4Enabled As Boolean, strChanGridSquare As String)
        'Reads one Trimode channel mode definition and its call sign, service code, frequency and hours,
        '   and writes it to the XML buffer
        'First check if the channel is in the relevant mode

        Dim strIndex = intChannelIndex.ToString

        Dim intMode = objTrimodeFile.GetInteger("Channels", "Mode " & strIndex, 0)

        ' ChanMode_BitFlags is tested first, so a slot with none of those bits set is skipped
        ' before the type check.
        If (intMode And ChanMode_BitFlags) = 0 Then
            'The channel hasn't got anything enabled
            Exit Sub
        End If

        Select Case intType
            Case 2
                If (intMode And ChanMode_Winmor) = 0 Then Exit Sub 'Channel not in this mode
            Case 1
                If (intMode And ChanMode_RP) = 0 Then Exit Sub 'Channel not in this mode
            Case 12
                If (intMode And ChanMode_Pactor) = 0 Then Exit Sub 'Channel not in this mode
            Case Else
                Exit Sub
        End Select

        'We need to include this channel.  First, begin the channel block
        objXml.BeginBlock("channel", "", "")

        Dim strValue = objTrimodeFile.GetString("Channels", "Call " & strIndex, "")
        objXml.AddElement("callsign", strValue)

        strValue = objTrimodeFile.GetString("Channels", "SC " & strIndex, "")
        objXml.AddElement("service_code", strValue)

        objXml.AddElement("grid_square", strChanGridSquare)

        Dim blnWide = objTrimodeFile.GetBoolean("Channels", "Wide Bandwidth " & strIndex, False)

        strValue = TranslateMode(intType, intMode, blnWide, blnP4Enabled)
        objXml.AddElement("mode", strValue)

        Dim intStartHour As Integer
        Dim intStopHour As Integer

        Dim intFrequency = objTrimodeFile.GetInteger("Channels", "Frequency " & strIndex, 0)
        ' Dividing by 100 gives a Double, and CInt rounds it to the nearest value with halves
        ' going to the even value. Example: 7101249 becomes 71012.49, then 71012, which is
        ' reported as 7101200.
        objXml.AddElement("frequency", (100 * CInt(intFrequency / 100)).ToString)

        intStartHour = objTrimodeFile.GetInteger("Channels", "Start Hour " & strIndex, 0)
        intStopHour = objTrimodeFile.GetInteger("Channels", "Stop Hour " & strIndex, 0)


        ' Equal start and stop hours are taken to mean all day. Otherwise both hours are padded to
        ' two digits, so 6 and 18 become "06-18".
        If intStartHour = intStopHour Then
            objXml.AddElement("hours", "00-23")
        Else
            objXml.AddElement("hours", Format(intStartHour, "00") & "-" & Format(intStopHour, "00"))
        End If

        objXml.AddElement("wide", blnWide.ToString)

        objXml.EndBlock()


    End Sub
    ''' <summary>
    ''' The checks run in a fixed order and each later match overwrites the earlier result, so
    ''' precedence is Vara, then ARDOP, then Winmor, then Robust Packet, then Pactor. Example: a
    ''' mode with both the P12 and Winmor bits set and blnWide true returns "22". A mode with none
    ''' of these bits returns "0".
    ''' </summary>
    Private Function TranslateMode(intType As Integer, intChanMode As Integer, blnWide As Boolean, blnP4Enabled As Boolean) As String
        'Translates modes declared in the Trimode.ini file back to RMS Relay modes

        Dim strChanMode As String = "0"    'Default

        'Notes -- In the Trimode modes, the chan mode code is the sum of all of the modes possible 
        'on a channel.  So, we need to interpret these mode codes individually, not
        'treat them as simple numbers.

        If (intChanMode And ChanMode_P34) <> 0 And (intChanMode And ChanMode_P12) <> 0 Then
            If blnP4Enabled Then
                strChanMode = "17"   'P1/2/3/4
            Else
                strChanMode = "13"   'P1/2/3
            End If
        ElseIf (intChanMode And ChanMode_P34) <> 0 Then
            If blnP4Enabled Then
                strChanMode = "19"   'P3/4
            Else
                strChanMode = "16"   'P3
            End If
        ElseIf (intChanMode And ChanMode_P12) <> 0 Then
            strChanMode = "12" 'P1/2
        End If

        If (intChanMode And ChanMode_RP) <> 0 Then
            strChanMode = "30"
        End If

        If (intChanMode And ChanMode_Winmor) <> 0 Then
            If blnWide Then
                strChanMode = "22"   '1600
            Else
                strChanMode = "21"   '500
            End If

        End If

        If (intChanMode And ChanMode_ARDOP) <> 0 Then
            If blnWide Then
                strChanMode = "43"  '1600
            Else
                strChanMode = "41"  '500
            End If
        End If

        If (intChanMode And ChanMode_Vara) <> 0 Then
            strChanMode = "50"
        End If

        Return strChanMode

    End Function

    ''' <summary>
    ''' Returns Nothing when the file does not exist, and PackagePacketParameters then skips the
    ''' packet block.
    ''' </summary>
    Private Function OpenPacketIniFile(strPacketFolder As String) As INIFile

        Dim strIniFileName = strPacketFolder & "RMS Packet.ini"

        If Not File.Exists(strIniFileName) Then Return Nothing

        Return New INIFile(strIniFileName, True, False)

    End Function

    ''' <summary>
    ''' Maps a baud rate to the upper limit of its band. Example: 9600 gives 3 and 3000 gives 2.
    ''' Rates above 38400 fall back to 0, the same code as 1200 baud or less.
    ''' </summary>
    Public Function GetPacketMode(intBaud As Integer) As Integer
        'Translates packet baud rate to mode for report codes

        If intBaud <= 1200 Then
            Return 0
        ElseIf intBaud <= 2400 Then
            Return 1
        ElseIf intBaud <= 4800 Then
            Return 2
        ElseIf intBaud <= 9600 Then
            Return 3
        ElseIf intBaud <= 19200 Then
            Return 4
        ElseIf intBaud <= 38400 Then
            Return 5
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Any rate of 1200 or less maps to 51, and any higher rate maps to 52.
    ''' </summary>
    Public Function GetVaraFMMode(intBaud As Integer) As Integer
        'Translates Vara FM mode to report Mode
        If intBaud <= 1200 Then
            Return 51
        Else
            Return 52
        End If

    End Function


End Class
