Option Strict Off
Option Explicit On

Partial Public Module Globals

#Region "Message IDs"
    Private Const strMidCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
    Private Const intMaxMidLength As Integer = 12           ' A B2 MID has at most 12 characters
    Private Const intMaxRoutingPartLength As Integer = 12   ' RMS callsign or forwarding flag of a routed storage ID

    ''' <summary>
    ''' A new message ID: 12 random upper-case letters and digits, as B2 uses.
    ''' </summary>
    Public Function GetNewRandomMid() As String
        Dim bytRandom(intMaxMidLength - 1) As Byte
        Using objRandom As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            objRandom.GetBytes(bytRandom)
        End Using
        Dim sbdMid As New StringBuilder(intMaxMidLength)
        For Each bytValue As Byte In bytRandom
            sbdMid.Append(strMidCharacters(bytValue Mod strMidCharacters.Length))
        Next
        Return sbdMid.ToString
    End Function

    ''' <summary>
    ''' A routed storage ID is "MID", "MID@RMS" or "MID@RMS@FLAG" (LocalMessage.MessageIdRMS and
    ''' DecodeB2Message build it). This returns the MID part.
    ''' </summary>
    Public Function GetBaseMid(ByVal strMid As String) As String
        If strMid Is Nothing Then Return ""
        Dim intAt As Integer = strMid.IndexOf("@"c)
        If intAt < 0 Then Return strMid
        Return strMid.Substring(0, intAt)
    End Function

    ''' <summary>
    ''' The destination RMS of a routed storage ID, "" when it has none.
    ''' </summary>
    Public Function GetMidRMS(ByVal strMid As String) As String
        If strMid Is Nothing Then Return ""
        Dim strParts() As String = strMid.Split("@"c)
        If strParts.Length < 2 Then Return ""
        Return strParts(1)
    End Function

    ''' <summary>
    ''' The forwarding flag of a routed storage ID (strHFOnlyFlag for radio-only), "" when it has none.
    ''' </summary>
    Public Function GetMidForwarding(ByVal strMid As String) As String
        If strMid Is Nothing Then Return ""
        Dim strParts() As String = strMid.Split("@"c)
        If strParts.Length < 3 Then Return ""
        Return strParts(2)
    End Function

    ''' <summary>
    ''' True for a B2 MID that is safe as a file name: 1 to 12 letters, digits, "-" or "_".
    ''' </summary>
    Public Function IsValidMessageId(ByVal strMid As String) As Boolean
        Return IsSafeIdPart(strMid, intMaxMidLength, True)
    End Function

    ''' <summary>
    ''' True for "MID", "MID@RMS" or "MID@RMS@FLAG" with a valid MID and an RMS and flag made of
    ''' letters, digits and "-". The ID names the message and partial files, so nothing else passes.
    ''' </summary>
    Public Function IsValidRoutedMessageStorageId(ByVal strId As String) As Boolean
        If strId Is Nothing Then Return False
        Dim strParts() As String = strId.Split("@"c)
        If strParts.Length > 3 OrElse Not IsValidMessageId(strParts(0)) Then Return False
        For intPart As Integer = 1 To strParts.Length - 1
            If Not IsSafeIdPart(strParts(intPart), intMaxRoutingPartLength, False) Then Return False
        Next
        Return True
    End Function

    Private Function IsSafeIdPart(ByVal strPart As String, ByVal intMaxLength As Integer, ByVal blnAllowUnderscore As Boolean) As Boolean
        If String.IsNullOrEmpty(strPart) OrElse strPart.Length > intMaxLength Then Return False
        For Each chrItem As Char In strPart
            If Not ((chrItem >= "A"c And chrItem <= "Z"c) Or (chrItem >= "a"c And chrItem <= "z"c) Or (chrItem >= "0"c And chrItem <= "9"c) _
                    Or chrItem = "-"c Or (blnAllowUnderscore And chrItem = "_"c)) Then Return False
        Next
        Return True
    End Function
#End Region

#Region "Partial messages"
    ''' <summary>
    ''' The offset to resume a received message from: the size of its partial file
    ''' (strPartialsDirectory &amp; MID &amp; ".bin") when that is above 0 and below the compressed
    ''' size, as SetInputPartialMessage accepts it. Any other partial file is deleted and 0 returned.
    ''' </summary>
    Public Function IsPartialMessage(ByVal strMid As String, ByVal intCompressedSize As Integer) As Integer
        Try
            Dim strFile As String = strPartialsDirectory & strMid & ".bin"
            If Not File.Exists(strFile) Then Return 0
            Dim lngLength As Long = New FileInfo(strFile).Length
            If lngLength > 0 And lngLength < intCompressedSize Then Return CInt(lngLength)
            DeletePartialMessage(strMid)
        Catch ex As Exception
            Exception("[IsPartialMessage] " & ex.Message, False)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Deletes the partial file of a message; True when there was one.
    ''' </summary>
    Public Function DeletePartialMessage(ByVal strMid As String) As Boolean
        Try
            Dim strFile As String = strPartialsDirectory & strMid & ".bin"
            If Not File.Exists(strFile) Then Return False
            File.Delete(strFile)
            Return True
        Catch ex As Exception
            Exception("[DeletePartialMessage] " & ex.Message, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the partial files not written to for intPartialsExpiration days.
    ''' </summary>
    Public Sub PurgeOldPartialInboundFiles()
        Try
            If Not Directory.Exists(strPartialsDirectory) Then Exit Sub
            For Each strFile As String In Directory.GetFiles(strPartialsDirectory, "*.bin")
                If (Date.UtcNow - File.GetLastWriteTimeUtc(strFile)).TotalDays >= intPartialsExpiration Then File.Delete(strFile)
            Next
        Catch ex As Exception
            Exception("[PurgeOldPartialInboundFiles] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every partial file (partial storage was switched off).
    ''' </summary>
    Public Sub PurgeAllPartialInboundFiles()
        Try
            If Not Directory.Exists(strPartialsDirectory) Then Exit Sub
            For Each strFile As String In Directory.GetFiles(strPartialsDirectory, "*.bin")
                File.Delete(strFile)
            Next
        Catch ex As Exception
            Exception("[PurgeAllPartialInboundFiles] " & ex.Message, False)
        End Try
    End Sub
#End Region

#Region "Trace route and RMS path"
    ''' <summary>
    ''' True when the subject carries the "/TRACEROUTE/" marker.
    ''' </summary>
    Public Function IsTraceRoute(ByVal strSubject As String) As Boolean
        If strSubject Is Nothing Then Return False
        Return strSubject.IndexOf("/TRACEROUTE/", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' For a traceroute reply subject ("/TRACEROUTE/ Reply for ADDRESS from CALL for MID", as
    ''' GeneratePingReply writes it) the address the report goes to; "" for any other subject.
    ''' </summary>
    Public Function IsTraceRouteReply(ByVal strSubject As String) As String
        Const strMarker As String = "/TRACEROUTE/ Reply for "
        If strSubject Is Nothing Then Return ""
        Dim intStart As Integer = strSubject.IndexOf(strMarker, StringComparison.OrdinalIgnoreCase)
        If intStart < 0 Then Return ""
        Dim strAddress As String = strSubject.Substring(intStart + strMarker.Length).Trim
        Dim intEnd As Integer = strAddress.IndexOf(" "c)
        If intEnd >= 0 Then strAddress = strAddress.Substring(0, intEnd)
        Return strAddress
    End Function

    ''' <summary>
    ''' The X-RMS-Path value: the path so far ("CALL@yyyy-MM-dd-HH:mm:ss" tokens, read back by
    ''' RMSPathToList) with this site's hop added, unless this site is already its last hop.
    ''' </summary>
    Public Function MakeRMSPath(ByVal strPath As String) As String
        If strPath Is Nothing Then strPath = ""
        strPath = strPath.Trim
        If strPath = "" Then Return MakeRMStrace()
        Dim strTokens() As String = strPath.Split(" "c)
        If strTokens(strTokens.Length - 1).StartsWith(strSiteCallsign & "@", StringComparison.OrdinalIgnoreCase) Then Return strPath
        Return strPath & " " & MakeRMStrace()
    End Function

    ''' <summary>
    ''' This site's hop of an RMS path, stamped with the current UTC time.
    ''' </summary>
    Public Function MakeRMStrace() As String
        Return strSiteCallsign & "@" & FormatStandardDate(Date.UtcNow)
    End Function
#End Region

#Region "B2 handshake"
    ''' <summary>
    ''' The name this relay gives itself in its SID and mode comment; LocalConnection and
    ''' HFConnection read the operating mode back from it (ParseInboundSID, ParseInboundOperatingMode).
    ''' </summary>
    Private Function OperatingModeName() As String
        If enmOperatingMode = OperatingMode.PostOffice Then Return "RMS Relay Local Store"
        If RadioNetwork() Then Return "RMS Relay Radio Network"
        If RadioNetworkNode() Then Return "RMS Relay Radio/Internet Network"
        If enmOperatingMode = OperatingMode.LocalStore Then Return "RMS Relay Local Store"
        Return "RMS Relay"
    End Function

    ''' <summary>
    ''' Our SID when we call another station: B2 compressed forwarding (B2F), hierarchical
    ''' addresses (H), MIDs (M) and BIDs ($), e.g. "[RMS Relay-3.1.0.0-B2FHM$]".
    ''' </summary>
    Public Function MakeSID() As String
        Return "[" & OperatingModeName() & "-" & Application.ProductVersion & "-B2FHM$]"
    End Function

    ''' <summary>
    ''' The SID we answer an incoming connection with; it is the one we call out with.
    ''' </summary>
    Public Function MakeIncomingSID() As String
        Return MakeSID()
    End Function

    ''' <summary>
    ''' The comment line sent before the SID that tells the peer our operating mode.
    ''' </summary>
    Public Function MakeOperatingModeComment() As String
        Return ";" & OperatingModeName()
    End Function

    ''' <summary>
    ''' The ";PR:" answer to a ";PQ:" challenge: the challenged password hash, the same that the
    ''' password tables hold (LocalDatabase password entries, RMSDatabaseLib).
    ''' </summary>
    Public Function MakeChallengeResponse(ByVal strChallenge As String, ByVal strPassword As String) As String
        If strChallenge Is Nothing Then strChallenge = ""
        If strPassword Is Nothing Then strPassword = ""
        Return New MD5lib.MD5().ChallengedPasswordString(strChallenge, strPassword)
    End Function

    ''' <summary>
    ''' A random challenge of 10 digits (";PQ:" challenges must be numeric).
    ''' </summary>
    Public Function GetRandomChallengePhrase() As String
        Dim bytRandom(9) As Byte
        Using objRandom As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            objRandom.GetBytes(bytRandom)
        End Using
        Dim sbdPhrase As New StringBuilder(bytRandom.Length)
        For Each bytValue As Byte In bytRandom
            sbdPhrase.Append(ChrW(AscW("0"c) + bytValue Mod 10))
        Next
        Return sbdPhrase.ToString
    End Function

    ''' <summary>
    ''' True when the SID is a user's client program, which gets ";PM:" lines for its pending
    ''' messages; another relay ("RMS RELAY ...", "WL2K-...") or a CMS does not.
    ''' </summary>
    Public Function WantPMLines(ByVal strSID As String) As Boolean
        If strSID Is Nothing Then Return False
        strSID = strSID.ToUpper
        Return Not strSID.Contains("RMS RELAY") AndAlso Not strSID.Contains("WL2K")
    End Function

    ''' <summary>
    ''' One ";PM: TO MID SIZE FROM SUBJECT" line for each pending message of the collection, which
    ''' holds LocalMessage objects (LocalConnection) or PendingMessageEntry objects (HFConnection).
    ''' </summary>
    Public Function GeneratePMList(ByVal cllMessages As Collection) As List(Of String)
        Dim lstLines As New List(Of String)
        Try
            If cllMessages Is Nothing Then Return lstLines
            For Each objItem As Object In cllMessages
                Dim objMessage As LocalMessage = TryCast(objItem, LocalMessage)
                If objMessage Is Nothing AndAlso TypeOf objItem Is PendingMessageEntry Then objMessage = CType(objItem, PendingMessageEntry).objMessage
                If objMessage Is Nothing OrElse objMessage.cllToAddresses.Count = 0 Then Continue For
                lstLines.Add(";PM: " & CType(objMessage.cllToAddresses(1), LocalAddress).RadioAddress & " " & GetBaseMid(objMessage.MessageId) & " " &
                             objMessage.UncompressedSize.ToString & " " & objMessage.Sender.RadioAddress & " " & objMessage.Subject)
            Next
        Catch ex As Exception
            Exception("[GeneratePMList] " & ex.Message, False)
        End Try
        Return lstLines
    End Function

    ''' <summary>
    ''' True when the password is the account's: its challenged hash matches the entry of the
    ''' downloaded password table.
    ''' </summary>
    Public Function ValidatePassword(ByVal strAccount As String, ByVal strPassword As String) As Boolean
        Try
            If objLocalDatabase Is Nothing OrElse String.IsNullOrEmpty(strAccount) OrElse String.IsNullOrEmpty(strPassword) Then Return False
            Dim objEntry As WinlinkInterop.Enumerations.PasswordEntry = objLocalDatabase.FindPasswordEntry(ImapFixUsername(strAccount))
            If objEntry Is Nothing Then Return False
            Return ConstantTimeEquals(MakeChallengeResponse(objEntry.strChallenge, strPassword), objEntry.strPasswordHash)
        Catch ex As Exception
            Exception("[ValidatePassword] " & ex.Message, False)
            Return False
        End Try
    End Function
#End Region

End Module
