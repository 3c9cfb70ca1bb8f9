Option Strict Off
Option Explicit On

Partial Public Module Globals

#Region "Network parameters"
    ''' <summary>
    ''' Publishes this station's own network parameters, the set a station report carries
    ''' (ReportParameters.PackageNetworkParameters) and ProcessParameters registers for a remote
    ''' station: forwarding ("HopDelay"), the frequency lists, blocked RMS, minimum path, propagation
    ''' override, forwarding hours, co-located RMS, Pactor levels, forwarding protocols and the
    ''' version record. They go through objRouting (which writes the network database in
    ''' local-database mode and the web service otherwise) and, on a master RMS, also straight into
    ''' objSQLdatabase. Returns "" or the first error.
    ''' </summary>
    Public Function RegisterNetworkParameters() As String
        Dim strStep As String = "Starting"
        Dim strResult As String = ""

        Try
            If objRouting Is Nothing Then Return "Cannot register network parameters because the routing library is not available"
            If enmOperatingMode = OperatingMode.PostOffice Then Return ""     ' A post office takes no part in the radio network
            If String.IsNullOrEmpty(strBaseCallsign) Then Return "Cannot register network parameters without a base callsign"
            If Not UseSQLdatabase() Then
                If Not blnSendToCMS Then Return ""
                If Not InternetAvailable(15) Then Return "Internet isn't available, so the network parameters can't be registered"
            End If

            Dim strProtocols As String = ""
            If blnForwardViaPactor Then strProtocols &= "P"
            If blnForwardViaVara Then strProtocols &= "V"
            Dim strCoLocated As String = ""
            If blnEnableCoLocatedRMS Then strCoLocated = If(strCoLocatedRMS, "")

            ' Name and value of each parameter, in the names ProcessParameters and RoutingLib read.
            Dim lstParameters As New List(Of KeyValuePair(Of String, String)) From {
                New KeyValuePair(Of String, String)("HopDelay", MakeForwardingParameters()),
                New KeyValuePair(Of String, String)("AllowFreq", ReadFrequencyList("AllowedFrequencies.txt", True)),
                New KeyValuePair(Of String, String)("ExFreq", ReadFrequencyList("ExcludedFrequencies.txt", True)),
                New KeyValuePair(Of String, String)("P3Freq", ReadFrequencyList("P3P4Frequencies.txt", True)),
                New KeyValuePair(Of String, String)("ExRMS", ReadFrequencyList("BlockedRMS.txt", False)),
                New KeyValuePair(Of String, String)("MinReqPath", intMinPathQuality.ToString & ";" & intMinPathReliability.ToString),
                New KeyValuePair(Of String, String)("PropOverride", If(strPropagationOverride, "")),
                New KeyValuePair(Of String, String)("ForwardingHours", If(strRadioForwardingHours, "")),
                New KeyValuePair(Of String, String)("CoLocatedRMS", strCoLocated),
                New KeyValuePair(Of String, String)("PactorLevels", intMinPactorLevel.ToString & ";" & intMaxPactorLevel.ToString),
                New KeyValuePair(Of String, String)("ForwardingProtocols", strProtocols)}

            ' Storing parameters makes the routing library recalculate, so the propagation work is
            ' kept apart as ProcessParameters does.
            SyncLock objPropagationLock
                For Each kvp As KeyValuePair(Of String, String) In lstParameters
                    strStep = kvp.Key
                    Dim strError As String = objRouting.SetNetworkParameter(strBaseCallsign, strPassword, kvp.Key, kvp.Value)
                    If UseSQLdatabase() AndAlso objSQLdatabase IsNot Nothing Then objSQLdatabase.SetNetworkParameter(strBaseCallsign, kvp.Key, kvp.Value)
                    If strError <> "" And strResult = "" Then strResult = "Error registering " & kvp.Key & ": " & strError
                Next

                strStep = "RMSRelayVersion"
                Dim strOptions As String = GetRmsRelayOptions(False)
                Dim strVersionError As String = objRouting.RegisterRMSRelay(strBaseCallsign, strPassword, Application.ProductVersion, strOptions, strServiceCodes, strGridSquare)
                If UseSQLdatabase() AndAlso objSQLdatabase IsNot Nothing Then objSQLdatabase.RegisterRMSRelay(strBaseCallsign, Application.ProductVersion, strOptions, strServiceCodes, strGridSquare)
                If strVersionError <> "" And strResult = "" Then strResult = "Error registering the RMS Relay version: " & strVersionError
            End SyncLock

            If strResult = "" Then
                RoutingLog("Registered network parameters for " & strBaseCallsign, False)
            Else
                RoutingLog(strResult, False)
            End If
        Catch ex As System.Exception
            Exception("[RegisterNetworkParameters] (" & strStep & ") " & ex.Message, False)
            strResult = "Error registering network parameters: " & ex.Message
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' Registers the network parameters on a background thread (thrRegisterParameters) so the
    ''' start-up does not wait for the network; a request while one runs is dropped.
    ''' </summary>
    Public Sub BeginRegisteringNetworkParameters()
        If thrRegisterParameters IsNot Nothing Then Return
        thrRegisterParameters = New System.Threading.Thread(AddressOf RegisterNetworkParametersThread)
        thrRegisterParameters.Priority = System.Threading.ThreadPriority.BelowNormal
        thrRegisterParameters.IsBackground = True
        thrRegisterParameters.Start()
    End Sub

    Private Sub RegisterNetworkParametersThread()
        Dim strError As String = RegisterNetworkParameters()
        If strError <> "" Then Exception("[BeginRegisteringNetworkParameters] " & strError, False)
        thrRegisterParameters = Nothing
    End Sub

    ''' <summary>
    ''' The "Hop Delay" value DialogRadioForwardingControl saves and the start-up reads back:
    ''' "delay;radioOnly;noCMS", e.g. "30;True;False" (the HopDelay network parameter has the same
    ''' form).
    ''' </summary>
    Public Function MakeForwardingParameters() As String
        Return intHopDelayExtra.ToString & ";" & blnRadioOnlyEndpoint.ToString & ";" & blnNoCMSForwarding.ToString
    End Function

    ''' <summary>
    ''' A list file of the Data folder as one ";"-separated line, as PackageNetworkParameters sends
    ''' it; a missing or unreadable file gives "". blnCollapse also joins runs of ";".
    ''' </summary>
    Private Function ReadFrequencyList(ByVal strFileName As String, ByVal blnCollapse As Boolean) As String
        Dim strList As String
        Try
            strList = File.ReadAllText(strDataDirectory & strFileName)
        Catch
            Return ""
        End Try
        strList = TrimBlankLines(strList).Replace(vbCr, ";").Replace(vbLf, "")
        If blnCollapse Then
            Do While strList.Contains(";;")
                strList = strList.Replace(";;", ";")
            Loop
        End If
        Return strList
    End Function

    ''' <summary>
    ''' Puts this station's own report (ReportParameters) into the network records the way a report
    ''' received from another station is processed (ProcessParameters): into the network database on
    ''' a master RMS, through the web service otherwise. strReason is logged.
    ''' </summary>
    Public Sub ReportOurParameters(ByVal strReason As String, ByVal blnRequestNetworkUpdate As Boolean)
        Try
            RoutingLog("Report our parameters (" & strReason & ")", False)
            Dim strError As String = ""
            Dim strReport As String = New ReportParameters().PackageParameters(blnRequestNetworkUpdate, strError)
            If strError <> "" Or strReport = "" Then
                RoutingLog("Unable to package our parameters: " & strError, False)
                Return
            End If

            Dim strCodes As String = "", strChannelHash As String = "", strMPSHash As String = "", strNetParamHash As String = ""
            Dim strProgramVerHash As String = "", strPasswordHash As String = "", strPasswordsHashcodeHash As String = ""
            Dim strPasswordChallenge As String = "", strGroupAddressHash As String = ""
            Dim blnSendNetworkUpdate As Boolean = False
            strError = New ProcessParameters().ProcessXMLfile(strReport, strCodes, strChannelHash, strMPSHash, strNetParamHash, strProgramVerHash,
                                                                strPasswordHash, strPasswordsHashcodeHash, strPasswordChallenge, strGroupAddressHash, blnSendNetworkUpdate)
            If strError <> "" Then RoutingLog("Reporting our parameters: " & strError, False)
        Catch ex As System.Exception
            Exception("[ReportOurParameters] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Queues this station's report for sending by radio (thrSendSiteParameters): the
    ''' ReportParameters XML, with a request for a network update, as a radio-only message to the
    ''' master RMS when one can be reached and to a hybrid RMS otherwise. Without blnForce it is sent
    ''' only when SendStationReportsViaRadio allows it. A request while one is being sent is dropped.
    ''' </summary>
    Public Sub QueueSendSiteParameters(ByVal strReason As String, ByVal blnForce As Boolean)
        If thrSendSiteParameters IsNot Nothing Then
            RoutingLog("Station report not queued (" & strReason & "): one is being sent", False)
            Return
        End If
        RoutingLog("Queue station report by radio (" & strReason & ")", False)
        ' Counted as today's report at once, so the daily check in the timer does not queue it again.
        intSiteRadioReportLastDay = Now.Day
        thrSendSiteParameters = New System.Threading.Thread(AddressOf SendSiteParametersThread)
        thrSendSiteParameters.Priority = System.Threading.ThreadPriority.BelowNormal
        thrSendSiteParameters.IsBackground = True
        thrSendSiteParameters.Start(blnForce)
    End Sub

    Private Sub SendSiteParametersThread(ByVal objForce As Object)
        Try
            SyncLock objStationReportLock
                If Not CBool(objForce) AndAlso Not SendStationReportsViaRadio() Then
                    RoutingLog("Station report by radio not sent: radio reports are not in use now", False)
                Else
                    Dim strError As String = ""
                    Dim strReport As String = New ReportParameters().PackageParameters(True, strError)
                    If strError <> "" Or strReport = "" Then
                        Exception("[QueueSendSiteParameters] Unable to package the station report: " & strError, False)
                    Else
                        Dim strDestination As String = strHybridRMS
                        If blnCanReachMaster Then strDestination = strMasterRMS
                        Dim strWarning As String = GenerateMessage(strDestination, "/STATIONREPORT/ " & strSiteCallsign, strReport, "", "RMS_Relay", True, True, True)
                        If strWarning <> "" Then RoutingLog("Station report: " & strWarning, False)
                        RoutingLog("Station report queued by radio to " & strDestination, False)
                    End If
                End If
            End SyncLock
        Catch ex As System.Exception
            Exception("[QueueSendSiteParameters] " & ex.Message, False)
        End Try
        thrSendSiteParameters = Nothing
    End Sub
#End Region

#Region "Network updates"
    ''' <summary>
    ''' Reads a station report that asks for a network update (the ReportParameters XML): its
    ''' callsign, service codes and the hashes of the data the station holds, which
    ''' PackNetworkParameters compares to send only what changed. strRequestSiteCallsign is the
    ''' site callsign of the report. Returns "" or why the request cannot be read.
    ''' </summary>
    Public Function ParseNetworkParameterRequest(ByVal strXml As String, ByRef strCallsign As String, ByRef strServiceCodes As String,
                                                 ByRef strChannelHash As String, ByRef strMPSHash As String, ByRef strNetParamHash As String,
                                                 ByRef strProgramVerHash As String, ByRef strRequestSiteCallsign As String,
                                                 ByRef strPasswordHashcodesHash As String, ByRef strPasswordChallenge As String,
                                                 ByRef strGroupAddressHash As String) As String
        Try
            If String.IsNullOrEmpty(strXml) Then Return "The network parameter request is empty"
            Dim objHead As XMLlib.XMLelement = New XMLlib.XMLclass().Parse(strXml, True)
            If objHead Is Nothing Then Return "Error parsing the network parameter request"
            Dim objMisc As XMLlib.XMLelement = objHead.Find("misc")
            If objMisc Is Nothing Then Return "The network parameter request has no misc section"

            strCallsign = objMisc.ValueOf("callsign", "")
            If strCallsign = "" Then Return "The network parameter request has no callsign"
            strServiceCodes = objMisc.ValueOf("service_codes", "")
            strChannelHash = objMisc.ValueOf("channels_hash", "")
            strMPSHash = objMisc.ValueOf("mps_hash", "")
            strNetParamHash = objMisc.ValueOf("networkparameters_hash", "")
            strProgramVerHash = objMisc.ValueOf("program_versions_hash", "")
            strPasswordHashcodesHash = objMisc.ValueOf("pw_hashcodes_hash", "")
            strPasswordChallenge = objMisc.ValueOf("pw_challenge", "")
            strGroupAddressHash = objMisc.ValueOf("ga_hash", "")

            strRequestSiteCallsign = strCallsign
            Dim objRelay As XMLlib.XMLelement = objHead.Find("rms_relay")
            If objRelay IsNot Nothing Then strRequestSiteCallsign = objRelay.ValueOf("site_callsign", strCallsign)
        Catch ex As System.Exception
            Exception("[ParseNetworkParameterRequest] " & ex.Message, False)
            Return "Error reading the network parameter request: " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Stores the password hashes of a network update (PackNetworkParameters' user_pw_param and
    ''' user_pw_hashcodes) in the network database's RelayPasswords, where LocalDatabase looks them
    ''' up. The hashes are only of use when made with our challenge (strCurrentChallenge). The
    ''' sections the update names as changed replace the stored entries of those sections (all of
    ''' them when it names none). blnPasswordRequestSent tells that the update answered our password
    ''' request, i.e. that hashes were stored. An update without passwords changes nothing.
    ''' </summary>
    Public Function ProcessPasswordUpdate(ByVal strXml As String, ByRef blnPasswordRequestSent As Boolean) As String
        blnPasswordRequestSent = False
        Try
            Dim objHead As XMLlib.XMLelement = New XMLlib.XMLclass().Parse(If(strXml, ""), True)
            If objHead Is Nothing Then Return "Error parsing the network update"
            Dim objParam As XMLlib.XMLelement = objHead.Find("user_pw_param")
            Dim objHashcodes As XMLlib.XMLelement = objHead.Find("user_pw_hashcodes")
            If objParam Is Nothing Or objHashcodes Is Nothing Then Return ""

            If objParam.ValueOf("challenge", "") <> strCurrentChallenge Then
                RoutingLog("Passwords of the network update not stored: they were made for another challenge", False)
                Return ""
            End If
            If objSQLdatabase Is Nothing Then Return "Cannot store passwords because the network database is not open"

            Dim lstEntries As New List(Of WinlinkInterop.Enumerations.PasswordEntry)
            For Each objPw As XMLlib.XMLelement In objHashcodes.Elements("pw")
                ' Each entry is "callsign:hash:challenge".
                Dim strParts() As String = objPw.ValueOf("", "").Split(":"c)
                If strParts.Length >= 3 AndAlso strParts(0).Trim <> "" Then
                    Dim objEntry As New WinlinkInterop.Enumerations.PasswordEntry
                    objEntry.strCallsign = strParts(0).Trim
                    objEntry.strPasswordHash = strParts(1)
                    objEntry.strChallenge = strParts(2)
                    lstEntries.Add(objEntry)
                End If
            Next

            Dim strSections As String = objParam.ValueOf("updated_sections", "")
            Dim lstDelete As New List(Of String)
            For Each strJson As String In objSQLdatabase.PasswordGetAll()
                Dim objStored As WinlinkInterop.Enumerations.PasswordEntry = Nothing
                Try
                    objStored = WinlinkInterop.JsonSerializer(Of WinlinkInterop.Enumerations.PasswordEntry).DeSerialize(strJson)
                Catch
                End Try
                If objStored Is Nothing OrElse String.IsNullOrEmpty(objStored.strCallsign) Then Continue For
                If strSections = "" OrElse objRouting Is Nothing OrElse strSections(objRouting.CallsignChecksum(objStored.strCallsign, strSections.Length)) = "1"c Then
                    lstDelete.Add(PasswordKey(objStored.strCallsign))
                End If
            Next
            objSQLdatabase.PasswordDeleteList(lstDelete)

            Dim strTimestamp As String = objSQLdatabase.CurrentNetTime()
            For Each objEntry As WinlinkInterop.Enumerations.PasswordEntry In lstEntries
                objSQLdatabase.ExecuteNonQuery("INSERT OR REPLACE INTO RelayPasswords (Callsign,Json,Timestamp) VALUES (@Callsign,@Json,@Timestamp);",
                    New Dictionary(Of String, Object) From {{"@Callsign", PasswordKey(objEntry.strCallsign)},
                        {"@Json", WinlinkInterop.JsonSerializer(Of WinlinkInterop.Enumerations.PasswordEntry).Serialize(objEntry)}, {"@Timestamp", strTimestamp}}, False)
            Next
            blnPasswordRequestSent = lstEntries.Count > 0
            RoutingLog("Network update: stored " & lstEntries.Count.ToString & " password hashes", False)
        Catch ex As System.Exception
            Exception("[ProcessPasswordUpdate] " & ex.Message, False)
            Return "Error storing the passwords of the network update: " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The RelayPasswords key of a callsign, as LocalDatabase keeps it: a tactical address as it
    ''' is, a callsign without its SSID.
    ''' </summary>
    Private Function PasswordKey(ByVal strCallsign As String) As String
        Dim strKey As String = UCase(If(strCallsign, "").Trim)
        If objSQLdatabase.IsValidTacticalAddress(strKey, True) Then Return strKey
        Return strKey.Split("-"c)(0)
    End Function

    ''' <summary>
    ''' Replaces the group addresses in the network database (RelayGroupAddresses, read by
    ''' LocalDatabase.FindGroupAddress) with the list of a network update: group_address_list holds
    ''' "group TAB address" lines, each encrypted with the update's misc datetime. The list is
    ''' sent whole, so it replaces the stored one. blnGroupAddressUpdateSent tells that it did.
    ''' </summary>
    Public Function ProcessGroupAddressUpdate(ByVal strXml As String, ByRef blnGroupAddressUpdateSent As Boolean) As String
        blnGroupAddressUpdateSent = False
        Try
            Dim objHead As XMLlib.XMLelement = New XMLlib.XMLclass().Parse(If(strXml, ""), True)
            If objHead Is Nothing Then Return "Error parsing the network update"
            Dim objList As XMLlib.XMLelement = objHead.Find("group_address_list")
            If objList Is Nothing Then Return ""
            Dim objMisc As XMLlib.XMLelement = objHead.Find("misc")
            Dim strDateTime As String = ""
            If objMisc IsNot Nothing Then strDateTime = objMisc.ValueOf("datetime", "")
            If strDateTime = "" Then Return "The network update has no date, so its group addresses cannot be read"

            Dim dicGroups As New SortedDictionary(Of String, GroupAddressEntry)
            For Each objGa As XMLlib.XMLelement In objList.Elements("ga")
                Dim strParts() As String = DecryptString(objGa.ValueOf("", ""), strDateTime).Split(CChar(vbTab))
                If strParts.Length < 2 OrElse strParts(0).Trim = "" OrElse strParts(1).Trim = "" Then Continue For
                Dim strGroup As String = strParts(0).Trim.ToUpper
                If Not dicGroups.ContainsKey(strGroup) Then dicGroups.Add(strGroup, New GroupAddressEntry With {.strCallsign = strGroup})
                dicGroups(strGroup).lstAddress.Add(strParts(1).Trim)
            Next
            If dicGroups.Count = 0 Then Return "Unable to read the group addresses of the network update"
            If objSQLdatabase Is Nothing Then Return "Cannot store group addresses because the network database is not open"

            Dim strTimestamp As String = objSQLdatabase.CurrentNetTime()
            objSQLdatabase.ExecuteNonQuery("DELETE FROM RelayGroupAddresses;", New Dictionary(Of String, Object), False)
            For Each objGroup As GroupAddressEntry In dicGroups.Values
                objGroup.strAddressList = String.Join(";", objGroup.lstAddress)
                objSQLdatabase.ExecuteNonQuery("INSERT OR REPLACE INTO RelayGroupAddresses (GroupCallsign,Json,Timestamp) VALUES (@GroupCallsign,@Json,@Timestamp);",
                    New Dictionary(Of String, Object) From {{"@GroupCallsign", objGroup.strCallsign},
                        {"@Json", WinlinkInterop.JsonSerializer(Of GroupAddressEntry).Serialize(objGroup)}, {"@Timestamp", strTimestamp}}, False)
            Next
            blnGroupAddressUpdateSent = True
            RoutingLog("Network update: stored " & dicGroups.Count.ToString & " group addresses", False)
        Catch ex As System.Exception
            Exception("[ProcessGroupAddressUpdate] " & ex.Message, False)
            Return "Error storing the group addresses of the network update: " & ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Applies the network updates (PackNetworkParameters XML) waiting in queNetworkUpdateMsg, as
    ''' the test in DialogRadioNetworkSettings does: passwords, group addresses, then the routing
    ''' data. Each applied update is recorded as the last one, from the station that prepared it,
    ''' and a propagation update is scheduled when the routing data asks for one.
    ''' </summary>
    Public Sub CheckPendingNetUpdates()
        Dim blnRebuild As Boolean = False
        Do While queNetworkUpdateMsg.Count > 0
            Dim strUpdate As String = Nothing
            Try
                strUpdate = TryCast(queNetworkUpdateMsg.Dequeue(), String)
            Catch
                Exit Do                                     ' Emptied by another thread
            End Try
            If String.IsNullOrEmpty(strUpdate) Then Continue Do

            Try
                Dim blnDone As Boolean = False
                Dim strError As String = ProcessPasswordUpdate(strUpdate, blnDone)
                If strError = "" Then strError = ProcessGroupAddressUpdate(strUpdate, blnDone)
                If strError = "" Then
                    Dim strGatewayAccess As String = "", blnBuild As Boolean = False, blnChannels As Boolean = False
                    Dim blnNetParameters As Boolean = False, blnVersions As Boolean = False, blnMPS As Boolean = False
                    SyncLock objPropagationLock
                        strError = objRouting.UnpackNetParameters(strUpdate, strGatewayAccess, blnBuild, blnChannels, blnNetParameters, blnVersions, blnMPS)
                    End SyncLock
                    If blnBuild Then blnRebuild = True
                End If
                If strError <> "" Then
                    Exception("[CheckPendingNetUpdates] " & strError, False)
                Else
                    Dim objHead As XMLlib.XMLelement = New XMLlib.XMLclass().Parse(strUpdate, True)
                    Dim objMisc As XMLlib.XMLelement = Nothing
                    If objHead IsNot Nothing Then objMisc = objHead.Find("misc")
                    dttLastNetworkUpdate = DateTime.UtcNow
                    strLastNetworkUpdateFrom = "radio"
                    If objMisc IsNot Nothing Then strLastNetworkUpdateFrom = objMisc.ValueOf("prepared_by", strLastNetworkUpdateFrom)
                    objINIFile.WriteString("Properties", "Last Network Update", FormatDate(dttLastNetworkUpdate, False))
                    objINIFile.WriteString("Properties", "Last Network Update From", strLastNetworkUpdateFrom)
                    RoutingLog("Applied the network update from " & strLastNetworkUpdateFrom, False)
                End If
            Catch ex As System.Exception
                Exception("[CheckPendingNetUpdates] " & ex.Message, False)
            End Try
        Loop
        If blnRebuild Then SchedulePropagationUpdate(intPropagationBuildDelaySeconds)
    End Sub

    ''' <summary>
    ''' Sets the network information up from the bootstrap file of our service that
    ''' DialogRadioNetworkSettings.MakeBootstrapFile writes into the program folder
    ''' (Ham_Bootstrap.zip, MARS_Bootstrap.zip or SHARES_Bootstrap.zip, with the same password):
    ''' its network XML and this station's own report (ReportParameters) go to
    ''' RouteCalculation.UnpackBootstrapFiles, which writes the data files. With blnIntent False
    ''' both documents are only opened and read, and no file is written. Returns "" or the error.
    ''' </summary>
    Public Function SetupBootstrapFile(ByVal blnIntent As Boolean) As String
        Try
            If objRouting Is Nothing Then Return "The routing library is not available"

            Dim strService As String = "Ham"
            Dim strZipPassword As String = "PublicHam"
            Dim lstCodes As List(Of String) = If(strServiceCodes, "").ToUpper.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries).ToList
            If objWL2KInterop.IsSHARESServiceCode(strServiceCodes) Then
                strService = "SHARES"
                strZipPassword = strSHARESServiceCode
            ElseIf Not String.IsNullOrEmpty(strMARSServiceCode) AndAlso lstCodes.Contains(strMARSServiceCode.Trim.ToUpper) Then
                strService = "MARS"
                strZipPassword = strMARSServiceCode
            End If

            Dim strZipFile As String = strExecutionDirectory & strService & "_Bootstrap.zip"
            If Not File.Exists(strZipFile) Then Return "The bootstrap file " & strZipFile & " was not found"

            Dim strNetXml As String = ""
            Using objZip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(strZipFile)
                For Each objEntry As Ionic.Zip.ZipEntry In objZip
                    If objEntry.IsDirectory OrElse Not objEntry.FileName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Using objStream As New MemoryStream
                        If String.IsNullOrEmpty(strZipPassword) Then
                            objEntry.Extract(objStream)
                        Else
                            objEntry.ExtractWithPassword(objStream, strZipPassword)
                        End If
                        strNetXml = Encoding.UTF8.GetString(objStream.ToArray).Trim(ChrW(&HFEFF))
                    End Using
                    Exit For
                Next
            End Using
            If strNetXml = "" Then Return "The bootstrap file " & strZipFile & " holds no network information"

            Dim strError As String = ""
            Dim strStationXml As String = New ReportParameters().PackageParameters(False, strError)
            If strError <> "" Or strStationXml = "" Then Return "Unable to package this station's parameters: " & strError

            If Not blnIntent Then
                If New XMLlib.XMLclass().Parse(strNetXml, True) Is Nothing Then Return "Error parsing the network information of " & strZipFile
                Return ""
            End If

            SyncLock objPropagationLock
                strError = objRouting.UnpackBootstrapFiles(strNetXml, strStationXml)
            End SyncLock
            If strError = "" Then RoutingLog("Set up network information from " & strZipFile, False)
            Return strError
        Catch ex As System.Exception
            Exception("[SetupBootstrapFile] " & ex.Message, False)
            Return "Error reading the bootstrap file: " & ex.Message
        End Try
    End Function
#End Region

#Region "Propagation"
    ''' <summary>
    ''' Loads the propagation matrix and routing information (SetUpRoutingInformation) on a
    ''' background thread (thrLoadProp); a request while one runs is dropped. A failed load marks
    ''' the matrix for an update, as the start-up does.
    ''' </summary>
    Public Sub BeginLoadingPropagationMatrix()
        If thrLoadProp IsNot Nothing Then Return
        thrLoadProp = New System.Threading.Thread(AddressOf LoadPropagationMatrixThread)
        thrLoadProp.Priority = System.Threading.ThreadPriority.BelowNormal
        thrLoadProp.IsBackground = True
        thrLoadProp.Start()
    End Sub

    Private Sub LoadPropagationMatrixThread()
        Try
            RoutingLog("Begin loading the propagation matrix", False)
            Dim strError As String = SetUpRoutingInformation()
            If strError <> "" And Not blnMakingPropagationMatrix Then
                RoutingLog("Error loading the propagation matrix: " & strError, False)
                blnUpdatePropogationAndMPS = True
            End If
        Catch ex As System.Exception
            Exception("[BeginLoadingPropagationMatrix] " & ex.Message, False)
        End Try
        thrLoadProp = Nothing
    End Sub

    ''' <summary>
    ''' Fills lstTooCloseRMS, the RMS of our service codes closer than "Minimum CMS forwarding km"
    ''' (intExcludeNearKm) to our grid square; they are left out when forwarding to a CMS by radio.
    ''' A distance of 0, or a grid square that is not valid, leaves the list empty. The list is
    ''' replaced whole, as it is read on other threads.
    ''' </summary>
    Public Sub SetupTooCloseRMS()
        Dim lstTooClose As New List(Of String)
        Try
            Dim strLatitude As String = "", strLongitude As String = ""
            If intExcludeNearKm > 0 AndAlso objRouting IsNot Nothing AndAlso GridSquareToDecimalDegrees(If(strGridSquare, ""), strLatitude, strLongitude) Then
                Dim lstRMS As List(Of String)
                SyncLock objPropagationLock
                    lstRMS = objRouting.GetRMSList(strServiceCodes)
                End SyncLock
                For Each strRMS As String In lstRMS
                    Dim strRMSGrid As String = objRouting.RMSGridSquare(strRMS)
                    If strRMS = strSiteCallsign OrElse Not GridSquareToDecimalDegrees(strRMSGrid, strLatitude, strLongitude) Then Continue For
                    ' RangeAndBearing gives dblRange in km.
                    If RangeAndBearing(strGridSquare, strRMSGrid).dblRange < intExcludeNearKm Then lstTooClose.Add(strRMS)
                Next
                If lstTooClose.Count > 0 Then RoutingLog("RMS closer than " & intExcludeNearKm.ToString & " km, not used to reach a CMS: " & String.Join(", ", lstTooClose), False)
            End If
        Catch ex As System.Exception
            Exception("[SetupTooCloseRMS] " & ex.Message, False)
        End Try
        lstTooCloseRMS = lstTooClose
    End Sub

    ''' <summary>
    ''' True when the propagation engine (dvoa.dll, which RouteCalculation loads from the program
    ''' folder) is installed. Otherwise it logs that and, in an interactive session, shows the
    ''' NeedVOAcap dialog; callers then build no propagation matrix.
    ''' </summary>
    Public Function WarnIfVoacapNotInstalled() As Boolean
        Try
            If File.Exists(strExecutionDirectory & "dvoa.dll") Then Return True
            RoutingLog("The propagation prediction engine dvoa.dll is not installed in " & strExecutionDirectory, False)
            If Environment.UserInteractive Then
                Using dlgNeedVOAcap As New NeedVOAcap
                    dlgNeedVOAcap.ShowDialog()
                End Using
            End If
        Catch ex As System.Exception
            Exception("[WarnIfVoacapNotInstalled] " & ex.Message, False)
        End Try
        Return False
    End Function
#End Region

#Region "Reports"
    ''' <summary>
    ''' Logs the operating mode, HF forwarding mode and option code, and reports them as an
    ''' "OperatingMode" event (ReportEvent).
    ''' </summary>
    Public Sub ReportMode()
        Try
            Dim strDetails As String = "Operating mode=" & enmOperatingMode.ToString & ", HF forwarding=" & enmHFForwardMode.ToString &
                ", Options=" & GetRmsRelayOptions(False)
            RoutingLog("Mode: " & strDetails, False)
            ReportEvent("OperatingMode", "", strSiteCallsign, "", "", strDetails)
        Catch ex As System.Exception
            Exception("[ReportMode] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports the program version as a "Version" relay report on winlink/programs/relay (the
    ''' WinlinkMQTT.RelayReport other relays read there, the details as JSON in Json). When the
    ''' broker is not connected, or publishing fails, it is stored with LogRelayEvent and
    ''' SendPendingMQTTEvents sends it later.
    ''' </summary>
    Public Sub ReportVersionMQTT(ByVal strProgram As String, ByVal strVersion As String, ByVal strOptions As String)
        Try
            If Not blnLogViaMQTT Then Exit Sub
            Dim dicVersion As New Dictionary(Of String, Object) From {
                {"Callsign", If(strSiteCallsign, "")}, {"Program", If(strProgram, "")}, {"Version", If(strVersion, "")},
                {"Options", If(strOptions, "")}, {"ServiceCodes", If(strServiceCodes, "")}, {"GridSquare", If(strGridSquare, "")},
                {"Timestamp", FormatNetTime()}}
            Dim objReport As New WinlinkMQTT.RelayReport
            objReport.Action = "Version"
            objReport.Json = Newtonsoft.Json.JsonConvert.SerializeObject(dicVersion)
            Dim strJson As String = WinlinkInterop.JsonSerializer(Of WinlinkMQTT.RelayReport).Serialize(objReport)

            Dim strResult As String = "Not connected to MQTT server"
            If MQTTconnected() Then strResult = objMQTT.Publish("winlink/programs/relay", strJson)
            If strResult <> "" AndAlso objLocalDatabase IsNot Nothing Then objLocalDatabase.LogRelayEvent("relay", strJson)
        Catch ex As System.Exception
            Exception("[ReportVersionMQTT] " & ex.Message, False)
        End Try
    End Sub
#End Region

#Region "Off-line watch"
    ''' <summary>
    ''' The program name the off-line watch is registered under: the product name, with the
    ''' "Notify SiteID" appended when one is set, so several relays of one callsign are watched
    ''' apart.
    ''' </summary>
    Public Function OfflineWatchProgram() As String
        Dim strProgram As String = Application.ProductName
        If Not String.IsNullOrEmpty(strOfflineWatchSiteID) Then strProgram &= "-" & strOfflineWatchSiteID.Trim
        Return strProgram
    End Function

    ''' <summary>
    ''' Registers the off-line watch (objWL2KInterop.WatchSet) with the notification hours and
    ''' e-mail addresses, and schedules the first ping. strOldProgramName is the program name the
    ''' watch had before the settings changed (DialogOfflineNotification; "" otherwise): a watch under
    ''' another name is removed, and so is the watch when notifications were turned off. Returns ""
    ''' or the error of the registration.
    ''' </summary>
    Public Function SetOfflineWatchInformation(ByVal strOldProgramName As String) As String
        Try
            Dim strProgram As String = OfflineWatchProgram()
            Dim strResult As String
            If Not String.IsNullOrEmpty(strOldProgramName) AndAlso strOldProgramName <> strProgram Then
                strResult = objWL2KInterop.WatchDelete(strBaseCallsign, strPassword, strOldProgramName)
                If strResult <> "" Then RoutingLog("Off-line watch " & strOldProgramName & " not removed: " & strResult, False)
            End If

            If intOfflineWatchHours > 0 AndAlso Not String.IsNullOrEmpty(strOfflineWatchEmails) Then
                strResult = objWL2KInterop.WatchSet(strBaseCallsign, strPassword, strProgram, intOfflineWatchHours, strOfflineWatchEmails)
                If strResult <> "" Then
                    blnOfflineNotifyActive = False
                    Return strResult
                End If
                dttNextWatchPing = DateTime.UtcNow.AddSeconds(20)
                blnOfflineNotifyActive = True
                RoutingLog("Registered off-line watch " & strProgram & " (" & intOfflineWatchHours.ToString & " hours)", False)
            Else
                blnOfflineNotifyActive = False
                dttNextWatchPing = Date.MaxValue
                If Not String.IsNullOrEmpty(strOldProgramName) Then
                    strResult = objWL2KInterop.WatchDelete(strBaseCallsign, strPassword, strProgram)
                    If strResult <> "" Then RoutingLog("Off-line watch " & strProgram & " not removed: " & strResult, False)
                End If
            End If
        Catch ex As System.Exception
            Exception("[SetOfflineWatchInformation] " & ex.Message, False)
            Return ex.Message
        End Try
        Return ""
    End Function
#End Region

#Region "Local IP addresses"
    ''' <summary>
    ''' Fills strLocalIPAddresses with the IPv4 addresses of this machine's interfaces that are up,
    ''' loopback first, for the listen-address lists of the settings dialogs. The loopback address
    ''' is always there.
    ''' </summary>
    Public Sub InitializeLocalIPAddresses()
        Dim lstAddresses As New List(Of String)
        Try
            For Each objInterface As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If objInterface.OperationalStatus <> System.Net.NetworkInformation.OperationalStatus.Up AndAlso
                   objInterface.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback Then Continue For
                For Each objAddress As System.Net.NetworkInformation.UnicastIPAddressInformation In objInterface.GetIPProperties().UnicastAddresses
                    If objAddress.Address.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then Continue For
                    Dim strAddress As String = objAddress.Address.ToString
                    If lstAddresses.Contains(strAddress) Then Continue For
                    If System.Net.IPAddress.IsLoopback(objAddress.Address) Then
                        lstAddresses.Insert(0, strAddress)
                    Else
                        lstAddresses.Add(strAddress)
                    End If
                Next
            Next
        Catch ex As System.Exception
            Exception("[InitializeLocalIPAddresses] " & ex.Message, False)
        End Try
        Dim strLoopback As String = System.Net.IPAddress.Loopback.ToString
        If Not lstAddresses.Contains(strLoopback) Then lstAddresses.Insert(0, strLoopback)
        strLocalIPAddresses = lstAddresses.ToArray
    End Sub
#End Region

#Region "Trimode"
    ''' <summary>
    ''' Stops RMS Trimode (KillTrimode) when it is running. strReason is logged; blnWait waits up to
    ''' ten seconds for the process to be gone.
    ''' </summary>
    Public Sub StopTrimode(ByVal strReason As String, ByVal blnWait As Boolean)
        Try
            If Not IsTrimodeRunning() Then
                intTrimodeProcessID = -1
                Return
            End If
            If strReason <> "" Then
                RoutingLog("Stopping RMS Trimode: " & strReason, False)
            Else
                RoutingLog("Stopping RMS Trimode", False)
            End If
            KillTrimode()
            If blnWait Then
                Dim dttLimit As Date = DateTime.UtcNow.AddSeconds(10)
                While IsTrimodeRunning() And DateTime.UtcNow < dttLimit
                    System.Threading.Thread.Sleep(500)
                End While
            End If
        Catch ex As System.Exception
            Exception("[StopTrimode] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reply lines on the Trimode command socket (objIPPortCommands), read as HFInterface reads its
    ''' own: a CMD line ends the pending command, a FAULT line marks it failed (and not recognized
    ''' when it says so), a DISCONNECTED line also ends it; CONNECTED gives the remote callsign, and
    ''' the status lines (READY, SCANSTOPPED, BUSY, BUFFERS, CONNECTED, DISCONNECTED) are kept in
    ''' strStatus. strCmdReply holds the last line, strCommandReply the last line other than CMD
    ''' while a command is pending.
    ''' </summary>
    Private Sub OnTNCCommandResponse(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn
        Dim strReply As String = e.Text.Trim.ToUpper
        If strReply = "" Then Exit Sub

        strCmdReply = strReply
        Dim strTokens() As String = strReply.Split(" "c)
        If blnCmdPending And strTokens(0) <> "CMD" Then strCommandReply = strReply

        Select Case strTokens(0)
            Case "CMD"
                blnCmdPending = False
            Case "FAULT"
                ' The command still ends with its CMD line.
                blnCmdSuccess = False
                If strReply.Contains("COMMAND NOT RECOGNIZED") Then blnCmdNotRecognized = True
                RoutingLog("Trimode reported fault: " & strReply, False)
            Case "CONNECTED"
                If strTokens.Length > 1 Then strRemoteCallsign = strTokens(1).Replace("-0", "")
                strStatus = strReply
            Case "DISCONNECTED"
                blnCmdPending = False
                strStatus = strReply
            Case "READY", "SCANSTOPPED", "BUSY", "BUFFERS"
                strStatus = strReply
            Case "TRIMODEPROCESSID"
                Dim intProcessID As Integer
                If strTokens.Length > 1 AndAlso Integer.TryParse(strTokens(1), intProcessID) Then intTrimodeProcessID = intProcessID
            Case Else
                RoutingLog("[Globals.OnTNCCommandResponse] Trimode sent unexpected reply = " & strReply, False)
        End Select
    End Sub
#End Region

End Module
