Option Strict Off
Option Explicit On

Partial Public Module Globals

#Region "Authorization"
    ''' <summary>
    ''' The off-line registration key check for strCallsign. A key is accepted only when it can be
    ''' verified for the callsign, and this program holds no means to verify one, so it never
    ''' returns 1 (valid key): it returns 0 when no key is on file ([Properties] "Registration Key",
    ''' which AcceptRegistrationKey stores as typed), leaving the decision to the stored and
    ''' licence-server checks, and -1 ("key not correct") when a key is on file. No key is made or
    ''' written here.
    ''' </summary>
    Public Function CheckLocalAuthorization(ByVal strCallsign As String) As Integer
        Try
            If objINIFile Is Nothing Then Return 0
            If objINIFile.GetString("Properties", "Registration Key", "").Trim = "" Then Return 0
            RoutingLog("The registration key on file cannot be verified for " & strCallsign & " and is not accepted", False)
            Return -1
        Catch ex As System.Exception
            Exception("[CheckLocalAuthorization] " & ex.Message, False)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Whether strCallsign holds an earlier authorization. What is stored after the licence server
    ''' accepted the account (the "Auth Check" hash and the privileges record) is a copy that carries
    ''' nothing the server signed: the hash is of the callsign alone. It cannot be verified, so it is
    ''' not accepted on its own and this returns False; only the licence server
    ''' (CheckAuthorizationCMS) authorizes.
    ''' </summary>
    Public Function CheckStoredAuthorization(ByVal strCallsign As String) As Boolean
        Try
            If objINIFile IsNot Nothing AndAlso objINIFile.GetString("Properties", "Auth Check", "") <> "" Then
                RoutingLog("The stored authorization for " & strCallsign & " cannot be verified and is not accepted", False)
            End If
        Catch ex As System.Exception
            Exception("[CheckStoredAuthorization] " & ex.Message, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Upper-case hex of the MD5 hash of the text's ASCII bytes (as RouteCalculation.GenerateHash),
    ''' e.g. for the "Auth Check" entry.
    ''' </summary>
    Public Function GenerateHash(ByVal strSource As String) As String
        Dim objMD5 As New MD5lib.MD5
        Return ByteArrayToHexString(objMD5.MD5ByteHash(Encoding.ASCII.GetBytes(If(strSource, ""))))
    End Function

    ''' <summary>
    ''' A password as the relay stores it in its database (PackPoSyncStation): "WLENC" and the hex of
    ''' the encrypted text, which is decrypted with the password key; a value without the prefix was
    ''' stored before encryption and is the password itself. "" gives "".
    ''' </summary>
    Public Function DecryptRelayStoredString(ByVal strStored As String) As String
        If String.IsNullOrEmpty(strStored) Then Return ""
        If strStored.StartsWith("WLENC", StringComparison.Ordinal) Then Return DecryptString(strStored.Substring(5), strPasswordKey)
        Return strStored
    End Function
#End Region

#Region "Service codes and site properties"
    ''' <summary>
    ''' True when strServiceCode is one of this site's service codes (the stored "ServiceCodes",
    ''' which the start-up reads only later than the first callers).
    ''' </summary>
    Public Function VerifyServiceCode(ByVal strServiceCode As String) As Boolean
        If String.IsNullOrWhiteSpace(strServiceCode) Then Return False
        Dim strCodes As String = strServiceCodes
        If objINIFile IsNot Nothing Then strCodes = objINIFile.GetString("Properties", "ServiceCodes", strServiceCodes)
        For Each strCode As String In If(strCodes, "").Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            If String.Equals(strCode, strServiceCode.Trim, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True for an amateur radio site: a ham service code and a ham base callsign.
    ''' </summary>
    Public Function HamUser() As Boolean
        Return objWL2KInterop.IsHamServiceCode(strServiceCodes) AndAlso objWL2KInterop.IsValidHamCallsign(strBaseCallsign)
    End Function

    ''' <summary>
    ''' The name of the first required site property that is missing or not valid ("base callsign",
    ''' "site callsign", "grid square", "service code", "password"), or "" when all are valid. The
    ''' rules are SiteProperties' own: a post office needs no password.
    ''' </summary>
    Public Function IsValidProperties() As String
        If Not IsValidCallsign(strBaseCallsign) Then Return "base callsign"
        If String.IsNullOrWhiteSpace(strSiteCallsign) Then Return "site callsign"
        If ValidateGridSquare(If(strGridSquare, "")) <> "" Then Return "grid square"
        If String.IsNullOrWhiteSpace(strServiceCodes) Then Return "service code"
        Dim intPasswordLength As Integer = If(strPassword, "").Trim.Length
        If enmOperatingMode <> OperatingMode.PostOffice And (intPasswordLength < 3 Or intPasswordLength > 12) Then Return "password"
        Return ""
    End Function
#End Region

#Region "Master RMS"
    ''' <summary>
    ''' Makes this station a master RMS, or ends that, and keeps it in [Properties] "Master RMS". A
    ''' master works from the network database (UseSQLdatabase), which is opened when needed, and the
    ''' routing library is switched with it. A station not allowed to be a master
    ''' (blnAllowMasterRMS) does not become one.
    ''' </summary>
    Public Sub SetMasterRMS(ByVal blnMaster As Boolean)
        Try
            If blnMaster And Not blnAllowMasterRMS Then
                RoutingLog("This station is not allowed to act as a master RMS", False)
                blnMaster = False
            End If
            blnIsMasterRMS = blnMaster
            If objINIFile IsNot Nothing Then objINIFile.WriteBoolean("Properties", "Master RMS", blnMaster)
            If blnMaster AndAlso objSQLdatabase Is Nothing Then InitializeSQLdatabase(True)
            If objRouting IsNot Nothing Then objRouting.SetUseLocalDatabase(UseSQLdatabase() AndAlso objSQLdatabase IsNot Nothing)
            RoutingLog("Master RMS = " & blnMaster.ToString, False)
        Catch ex As System.Exception
            Exception("[SetMasterRMS] " & ex.Message, False)
        End Try
    End Sub
#End Region

#Region "Start-up"
    ''' <summary>
    ''' Ends every other running copy of RMS Relay (the restart-loop guard), found by the process
    ''' name the start-up's old-copy check uses.
    ''' </summary>
    Public Sub KillAnyRMSRelay()
        Dim intMyProcessID As Integer = Process.GetCurrentProcess.Id
        Try
            For Each objProcess As Process In Process.GetProcessesByName("RMS Relay")
                If objProcess.Id = intMyProcessID Then Continue For
                Try
                    RoutingLog("Killing other copy of RMS Relay.  Process ID = " & objProcess.Id.ToString, False)
                    objProcess.Kill()
                Catch
                End Try
            Next
        Catch ex As System.Exception
            Exception("[KillAnyRMSRelay] " & ex.Message, False)
        End Try
    End Sub
#End Region

End Module
