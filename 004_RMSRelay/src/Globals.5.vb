' Shared helpers for the relay: Maidenhead grid square conversion and validation, callsign and
' SMTP client IP checks, queuing of internally generated messages, log routing and log or file
' expiry, hybrid network node setup, and control of the RMS Trimode program through its INI file
' and process. The helpers share module-level state (objINIFile, strTrimodeFolder,
' intTrimodeProcessID, the Pactor and Vara flags, the operating mode) that other methods read and
' write, so call order matters. ConfigureAsHybridNode changes settings in memory, writes them to
' the INI file and flushes, then pushes them to routing and Trimode. Option Compare Text makes
' every = and < or > string comparison here case-insensitive, so callsign, grid square and mailbox
' checks accept lowercase input.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports nsoftware.IPWorks
Imports Ionic.Zip
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports WinlinkInterop
Imports System.Runtime.InteropServices
Imports RMSDatabaseLib
Imports System.Diagnostics.Eventing.Reader
Imports RoutingLib
Imports System.Globalization
Imports CleverComponents.InetSuite
Imports System.Threading
Imports System.Web.UI
Imports WinlinkMQTT
Imports XMLlib
Imports System.Xml.Schema

Partial Public Module Globals
    ''' <summary>
    ''' Converts a 4- or 6-character locator to the centre of its square. The first letter picks a
    ''' 20-degree longitude band, the second a 10-degree latitude band, the digits pick 2 by 1
    ''' degrees, and the optional letters pick 5 by 2.5 minutes. On any rejection it logs through
    ''' Exception and returns the object built with False, with no coordinates set.
    ''' </summary>
    Public Function GridSquareToLatitudeLongitude(ByVal strGridSquare As String) As WinlinkInterop.Enumerations.LatitudeLongitude

        Dim sngLatitude As Double
        Dim sngLongitude As Double
        Dim strChars As String
        Dim strEntry As String
        Dim objLatitudeLongitude As New WinlinkInterop.Enumerations.LatitudeLongitude(False)

        ' Validation runs on the trimmed input and outside the Try. Four-character locators are
        ' checked inside the Try, and a Nothing argument throws to the caller.
        Dim strError As String = ""
        ' Any trimmed length other than 4 must pass the full 6-character check, so 5- or
        ' 8-character locators are rejected here. A 4-character locator is only checked by the
        ' letter and digit tests below, without the A to R range check.
        If strGridSquare.Trim.Length <> 4 Then strError = ValidateGridSquare(strGridSquare.Trim)
        If strError <> "" Then
            Exception("[GridSquareToLatitudeLongitude] " & strError & ". Gridsquare = " & strGridSquare, False)
            Return objLatitudeLongitude
        End If

        Try
            strEntry = strGridSquare.Trim.ToUpper
            If strEntry.Length < 4 Then
                Exception("[GridSquareToLatitudeLongitude] GridSquare < 4 char. Gridsquare = " & strGridSquare, False)
                Return objLatitudeLongitude
            End If
            If Char.IsLetter(strEntry(0)) = False Or Char.IsLetter(strEntry(1)) = False Or Char.IsDigit(strEntry(2)) = False Or Char.IsDigit(strEntry(3)) = False Then
                Exception("[GridSquareToLatitudeLongitude] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                Return objLatitudeLongitude
            End If
            ' Given the validation above, any entry longer than 4 that reaches this point is
            ' exactly 6 characters.
            If strEntry.Length > 4 Then
                If strEntry.Length < 6 Then
                    Exception("[GridSquareToLatitudeLongitude] GridSquare < 6 char. Gridsquare = " & strGridSquare, False)
                    Return objLatitudeLongitude
                End If
                If Char.IsLetter(strEntry(4)) = False Or Char.IsLetter(strEntry(5)) = False Then
                    Exception("[GridSquareToLatitudeLongitude] Invalid GridSquare. Gridsquare = " & strGridSquare, False)
                    Return objLatitudeLongitude
                End If
            End If

            strChars = "ABCDEFGHIJKLMNOPQRSTUVWX"
            ' Latitude is -100 + 10*(index of second letter + 1) + fourth digit. For "FN31" N has
            ' index 13, so -100 + 140 + 1 = 41.
            sngLatitude = -100 + 10 * (1 + CInt(strChars.IndexOf(strEntry.Substring(1, 1)))) + CInt(strEntry.Substring(3, 1))

            ' Both branches compute 20*(index of first letter + 1) - 200 + 2*third digit. For
            ' "FN31" F has index 5, so -200 + 120 + 6 = -74.
            If strChars.IndexOf(strEntry.Substring(0, 1)) < 9 Then
                sngLongitude = -200 + 20 * (1 + CInt(strChars.IndexOf(strEntry.Substring(0, 1)))) + 2 * CInt(strEntry.Substring(2, 1))
            Else
                sngLongitude = 20 * (1 + CInt(strChars.IndexOf(strEntry.Substring(0, 1)))) - 200 + 2 * CInt(strEntry.Substring(2, 1))
            End If

            ' set LatitudeLongitude to the center of the 4 letter grid square
            If strEntry.Length = 6 Then
                ' The subsquare letters add the centre of a 2.5-minute by 5-minute cell. For
                ' "FN31PR", R has index 17, so latitude gains (45 - 1.25)/60 ≈ 0.729. P has index
                ' 15, so longitude gains 77.5/60 ≈ 1.292, giving about 41.729, -72.708.
                sngLatitude += (2.5 * (1 + CInt(strChars.IndexOf(strEntry.Substring(5, 1)))) - 1.25) / 60
                sngLongitude += (-2.5 + 5 * (1 + CInt(strChars.IndexOf(strEntry.Substring(4, 1))))) / 60
            Else
                ' move to center of 2 letter grid square
                sngLatitude += 0.5
                sngLongitude += 1

            End If

            objLatitudeLongitude.dblLatitude = sngLatitude
            objLatitudeLongitude.dblLongitude = sngLongitude
            objLatitudeLongitude.blnValid = True

            Return objLatitudeLongitude

        Catch excError As Exception
            ' Any unexpected error is logged with the input and returns the invalid result instead
            ' of throwing.
            Exception("[GridSquareToLatitudeLongitude] (" & strGridSquare & ") " & excError.Message, False)
            Return objLatitudeLongitude
        End Try

    End Function

    ''' <summary>
    ''' Returns an error message, or "" when the locator is valid. It requires exactly 6 characters
    ''' with no trimming, so callers must trim first.
    ''' </summary>
    Public Function ValidateGridSquare(ByVal strGridSquare As String) As String

        If strGridSquare.Length <> 6 Then Return "Error: The grid square must be 6 characters long."
        If Char.IsLetter(strGridSquare(0)) = False Or Char.IsLetter(strGridSquare(1)) = False _
            Then Return "Error: The first two characters of the grid square must be letters"
        ' Because of Option Compare Text these range tests are case-insensitive, so "fn31pr"
        ' passes the same as "FN31PR".
        If strGridSquare(0) > "R" Or strGridSquare(1) > "R" Then Return "Error: The first two letters of the grid square must be in the range A to R"
        If Char.IsDigit(strGridSquare(2)) = False Or Char.IsDigit(strGridSquare(3)) = False Then _
            Return "Error: The third and fourth characters of a grid square must be digits"
        If Char.IsLetter(strGridSquare(4)) = False Or Char.IsLetter(strGridSquare(5)) = False _
            Then Return "Error: The last two characters of the grid square must be letters"
        If strGridSquare(4) > "X" Or strGridSquare(5) > "X" Then Return "Error: The last two letters of the grid square must be in the range A to X"

        Return ""

    End Function

    ''' <summary>
    ''' Returns a user-facing error text, or "" when no problem is found. Having no internet
    ''' connection or getting no gateway response is treated as no problem, not as a failure.
    ''' </summary>
    Public Function VerifyGatewayAccess() As String

        If objWL2KInterop.HaveInternetConnection("Relay:VerifyGatewayAccess", False) = False Then
            Return ""
        End If

        Dim objResponse As WinlinkServiceClasses.AccountGatewayAccessGetResponse = objWL2KInterop.CheckGatewayAccess(strBaseCallsign, False)
        If objResponse Is Nothing Then
            Return ""
        End If

        If objResponse.GatewayAccess = False Then
            Return "Your callsign " & strBaseCallsign & " is not authorized for Winlink gateway access."
        End If

        Dim enmResult As WinlinkInterop.Enumerations.AccountValidationCodes = objWL2KInterop.AccountPasswordValidate(strBaseCallsign, strPassword, "", "")
        ' A result counts as acceptable when it equals Valid or has the numeric value 0. Any other
        ' code is reported as a wrong password.
        If enmResult <> WinlinkInterop.Enumerations.AccountValidationCodes.Valid And CInt(enmResult) <> 0 Then
            Return "Your password is not correct."
        End If

        Return ""

    End Function

    Public Function IsUSham(ByVal strCallsign As String) As Boolean

        Return objWL2KInterop.IsUSHAMCallSign(strCallsign)

    End Function

    Public Function IsWDTcallsign(Optional ByVal strCallsign As String = "") As Boolean

        'Used to determine if a special configuration file is used for ALE testing
        'Test RMS sites at land stations usually were programmed to send withheld messages
        '        to another RMS with an autoforward flag in the subject line to hasten ALE testing
        '        The ZALNOZA callsigns used are listed here.

        If strCallsign = "" Then strCallsign = strBaseCallsign

        ' The comparison is case-insensitive under Option Compare Text, so lowercase forms of
        ' these callsigns also match.
        If strCallsign = "N0TST1" Or strCallsign = "N0TST2" Or strCallsign = "N0TST3" Or strCallsign = "N0TST4" _
            Or strCallsign = "N0TST5" Or strCallsign = "N0TST6" Or strCallsign = "N0TST7" Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' True for the seven reserved service names listed, matched without regard to case.
    ''' </summary>
    Public Function SystemCallsign(ByVal strCallsign As String) As Boolean

        If strCallsign = "INQUIRY" Or strCallsign = "QTH" Or strCallsign = "OPTIONS" Or strCallsign = "NEXUS" Or
            strCallsign = "SYSTEM" Or strCallsign = "SERVICE" Or strCallsign = "CHANNELS" Then

            Return True

        End If

        Return False

    End Function

    Public Function IsValidEmailIP(ByVal strIP As String) As Boolean

        If strSmtpIPRestriction = "*.*.*.*" Then Return True

        Dim strIPbytes As String() = strIP.Split(CChar("."))
        ' An address that does not split into four parts is rejected. A mask that does not split
        ' into four parts applies no restriction.
        If strIPbytes.Count <> 4 Then Return False

        Dim strMaskBytes As String() = strSmtpIPRestriction.Split(CChar("."))
        If strMaskBytes.Count <> 4 Then Return True

        For i = 0 To 3
            If strMaskBytes(i).Trim <> "*" Then
                ' Octets are compared as numbers, so "010" matches "10". A non-numeric octet in
                ' either string makes Convert.ToInt32 throw to the caller.
                Dim intOctet As Integer = Convert.ToInt32(strIPbytes(i).Trim)
                Dim intMaskOctet As Integer = Convert.ToInt32(strMaskBytes(i).Trim)
                If intOctet <> intMaskOctet Then
                    Return False
                End If
            End If
        Next

        Return True

    End Function
    ''' <summary>
    ''' Builds a LocalMessage with a new random message ID, adds traces, logs and queues it through
    ''' SaveNewMessage. The return value is a status text: "" with no attachment, the attachment's
    ''' uncompressed size on success, or an error text when the file cannot be read.
    ''' </summary>
    Public Function GenerateMessage(ByVal strRecipient As String, ByVal strSubject As String, strBody As String,
                                    Optional ByVal strSender As String = "", Optional ByVal strSource As String = "",
                                    Optional ByVal blnForceRouting As Boolean = False, Optional ByVal blnRadioOnly As Boolean = False,
                                    Optional ByVal blnAutoForward As Boolean = False, Optional ByVal strFileName As String = "") As String

        Dim strMid As String
        Dim strErrorMessage = ""
        Dim objMessage As New LocalMessage

        objMessage.AddAddress(strRecipient, False)
        ' The station grid square is attached only when the site itself is the sender, not when a
        ' caller supplies another sender.
        If strSender <> "" Then
            objMessage.SetSender(strSender)
        Else
            objMessage.SetSender(strSiteCallsign)
            objMessage.SetGridsquare(strGridSquare)
        End If
        ' The "/auto/" subject marker is added only when the message is both radio-only and
        ' auto-forwarded.
        If blnRadioOnly And blnAutoForward Then
            objMessage.SetSubject(strSubject & " /auto/")
        Else
            objMessage.SetSubject(strSubject)
        End If
        If strSource <> "" Then
            objMessage.SetSource(strSource)
        Else
            objMessage.SetSource("RMS_Relay")
        End If
        objMessage.SetRMSOriginator(strSiteCallsign)

        If blnRadioOnly Then objMessage.SetRoutingFlag(strHFOnlyFlag)

        objMessage.SetAutoForward(blnAutoForward)

        strMid = GetNewRandomMid()
        objMessage.SetMessageID(strMid)

        objMessage.SetBody(strBody)

        If strFileName <> "" Then
            If File.Exists(strFileName) Then
                Dim objAttach As New Globals.Attachment
                Try
                    Dim strFileBaseName As String = strFileName
                    ' The attachment keeps only the part after the last backslash. A path with no
                    ' backslash, or one at position 0, is used whole.
                    Dim intBackslashPosition = strFileName.LastIndexOf("\"c)
                    If intBackslashPosition > 0 Then strFileBaseName = strFileName.Substring(intBackslashPosition + 1)

                    objAttach.Image = ReadFileBytes(strFileName)
                    objAttach.FileName = strFileBaseName
                    strErrorMessage = "Uncompressed size of " & strFileBaseName & " = " & objAttach.Image.Length.ToString
                    objMessage.Attachments.Add(objAttach)
                Catch
                    strErrorMessage = "Unable to find file for message: " & strFileName
                    RoutingLog("Unable to find file for message: " & strFileName)
                End Try
            Else
                strErrorMessage = "Unable to find file for message: " & strFileName
                RoutingLog("Unable to find file for message: " & strFileName)
            End If
        End If

        ' Both trace entries are recorded before SaveNewMessage, so the trace shows the generated
        ' ID even if saving fails.
        objMessageTrace.Add(objMessage.MessageId, "GenerateMessage", "Generate message: " & objMessage.MessageId & " (ForceRouting=" & blnForceRouting.ToString & ", RadioOnly=" & blnRadioOnly.ToString & ")", strSiteCallsign, strRecipient, "", "", "", 0, 0)
        objMessageTrace.Add(objMessage.MessageId, "QueueMessage", "Post message " & strMid, objMessage.RMSOriginator, "", "", objMessage.Subject, strRecipient, 0, 0)

        RoutingLog("Queue internally generated message to " & strRecipient & ", Subject=" & strSubject & ", ForceRouting=" & blnForceRouting.ToString & ", RadioOnly=" & blnRadioOnly.ToString)

        ' blnForceRouting is passed for both of the first two SaveNewMessage arguments.
        objMessage.SaveNewMessage(blnForceRouting, blnForceRouting, blnRadioOnly, False, False, False)

        Return strErrorMessage

    End Function

#Region "Logging"
    ''' <summary>
    ''' Byte overload: converts the data with ByteArrayToString and hands it to the string overload.
    ''' Checking the flag first skips that conversion when tracing is off.
    ''' </summary>
    Public Sub IoTrace(ByVal strHeader As String, ByVal bytData As Byte())

        If blnDoIoTrace = False Then Exit Sub

        IoTrace(strHeader, ByteArrayToString(bytData))

    End Sub
    Public Sub IoTrace(ByVal strHeader As String, ByVal strText As String)

        If blnDoIoTrace = False Then Exit Sub
        ' The header is prefixed as "header: text" only when it is not empty.
        If strHeader <> "" Then strText = strHeader & ": " & strText

        QueueLogEntry("Logs\IoTrace_Relay", strText)

    End Sub
    ''' <summary>
    ''' All these log helpers queue their text under a relative log name (Logs\Routing, Logs\Email,
    ''' Logs\PoSync, Logs\IoTrace_Relay) through QueueLogEntry instead of writing the file directly.
    ''' </summary>
    Public Sub RoutingLog(ByVal strText As String, Optional ByVal blnAlwaysWrite As Boolean = False)

        QueueLogEntry("Logs\Routing", strText)

    End Sub


    ''' <summary>
    ''' Keeps only the part before the first "@" and upper-cases it, so "ab@cd" becomes "AB".
    ''' Nothing passes through as Nothing.
    ''' </summary>
    Public Function ImapFixUsername(strUserName As String) As String

        If strUserName Is Nothing Then Return Nothing

        Dim atPos As Integer = strUserName.IndexOf("@")
        If atPos >= 0 Then strUserName = strUserName.Substring(0, atPos)

        Return strUserName.ToUpper

    End Function

    Public Function ImapFixMailbox(ByVal strMailbox As String) As String

        If strMailbox Is Nothing Then Return Nothing

        ' Any casing of INBOX is normalised to upper case. Other mailbox names keep their case.
        If strMailbox.ToUpper = "INBOX" Then strMailbox = "INBOX"

        Return strMailbox

    End Function

    ''' <summary>
    ''' Warnings go through ImapTrace, so they reach the email log only when IMAP tracing is on.
    ''' </summary>
    Public Sub ImapWarn(ByVal strText As String)

        ImapTrace(strText)

    End Sub

    Public Sub ImapTrace(ByVal strText As String)

        If blnImapTrace = False Then Exit Sub

        EmailLog(strText)

    End Sub

    Public Sub EmailLog(ByVal strText As String, Optional ByVal blnAlwaysWrite As Boolean = False)

        QueueLogEntry("Logs\Email", strText)

    End Sub

    Public Sub PoSyncLog(ByVal strText As String, Optional ByVal blnAlwaysWrite As Boolean = False)

        QueueLogEntry("Logs\PoSync", strText)

    End Sub

    Public Function SpecificLogFile(ByVal strFolder As String, ByVal strFileName As String, ByVal strDate As String) As String

        Dim strLogFileName As String

        ' strFolder must end with a path separator, because the name is joined directly as folder
        ' & name & " " & date & ".log".
        strLogFileName = strFolder & strFileName & " " & strDate & ".log"

        ' The existence test runs under objLogLock, the same lock MostRecentLogFile holds while it
        ' scans the folder. The result is "" when the file is absent.
        SyncLock objLogLock
            If File.Exists(strLogFileName) = False Then
                strLogFileName = ""
            End If
        End SyncLock

        Return strLogFileName

    End Function
    ''' <summary>
    ''' Returns the full path of the .log file in strFolder, matched on "\" &amp; strProgramName,
    ''' that has the latest last-write time, or "" when none matches. A missing folder makes
    ''' Directory.GetFiles throw to the caller.
    ''' </summary>
    Public Function MostRecentLogFile(ByVal strFolder As String, ByVal strProgramName As String) As String

        Dim dttLastWrite As Date
        Dim dttFileWrite As Date
        Dim strFile As String

        dttLastWrite = Now.AddDays(-999)
        strFile = ""

        SyncLock objLogLock
            For Each strLogFile As String In Directory.GetFiles(strFolder)
                ' String.Contains and EndsWith are not affected by Option Compare Text, so the
                ' program name and the ".log" extension must match case exactly.
                If strLogFile.Contains("\" & strProgramName) And strLogFile.EndsWith(".log") Then
                    dttFileWrite = File.GetLastWriteTime(strLogFile)
                    ' The strFile = "" test makes the first match always win, whatever the
                    ' starting date is.
                    If strFile = "" OrElse dttFileWrite > dttLastWrite Then
                        strFile = strLogFile
                        dttLastWrite = dttFileWrite
                    End If
                End If
            Next
        End SyncLock

        Return strFile

    End Function

    ''' <summary>
    ''' Deletes .log files under the execution directory whose names end in an eight-digit yyyyMMdd
    ''' date just before the extension, once they are older than intLogFileExpiration days. Any
    ''' error stops the scan silently.
    ''' </summary>
    Public Sub ExpireOldLogFiles(strLogFolder As String)

        Try

            Dim strFolder As String = strExecutionDirectory & strLogFolder
            If Directory.Exists(strFolder) Then
                Dim i As Integer
                Dim strDate As String
                Dim dttLogDate As DateTime

                For Each strFile As String In Directory.GetFiles(strFolder)
                    ' YYYYMMDD
                    i = strFile.LastIndexOf(".")
                    If strFile.EndsWith(".log") And i > 0 Then
                        ' Takes the eight characters in front of the final dot. If they do not
                        ' parse as a date, the inner Catch skips the file.
                        strDate = strFile.Substring(i - 8, 8)
                        Try
                            dttLogDate = DateTime.ParseExact(strDate, "yyyyMMdd", CultureInfo.InvariantCulture)
                            ' Age is measured from midnight of the parsed date against UTC now.
                            ' The file is deleted only when it is strictly more than
                            ' intLogFileExpiration days old.
                            If DateTime.UtcNow.Subtract(dttLogDate).TotalDays > intLogFileExpiration Then File.Delete(strFile)
                        Catch exEx As Exception
                            'Do nothing
                        End Try
                    End If
                Next
            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every file directly in the folder, relative to the execution directory, whose
    ''' creation time is at least intExpirationDays old. A value of 0 deletes all of them. A file
    ''' that fails to delete is skipped.
    ''' </summary>
    Public Sub ExpireOldFiles(ByVal strFolder As String, ByVal intExpirationDays As Integer)

        Try

            Dim strTotalPath As String = strExecutionDirectory & strFolder
            If Directory.Exists(strTotalPath) Then
                For Each strFileName In Directory.GetFiles(strTotalPath)
                    Dim dttCreationTime As DateTime = File.GetCreationTime(strFileName)
                    Dim tsDiff As TimeSpan = DateTime.Now - dttCreationTime
                    If tsDiff.TotalDays >= intExpirationDays Then
                        Try
                            File.Delete(strFileName)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If

        Catch
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' True when the TNC type text contains either of the two model numbers tested here.
    ''' </summary>
    Public Function P4modem(ByVal strTNCtype As String) As Boolean

        If strTNCtype.Contains("7800") Or strTNCtype.Contains("7400") Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Switches the station to hybrid network operation. It updates the globals, persists them to
    ''' the INI file and flushes, publishes Pactor levels and forwarding protocols to routing, makes
    ''' sure Trimode uses the relay, and schedules a propagation rebuild.
    ''' </summary>
    Public Sub ConfigureAsHybridNode()

        blnAutoNetworkEnable = False

        ' A maximum Pactor level of 1 is raised to 2. Other values are left unchanged in the US
        ' ham branch.
        If intMaxPactorLevel = 1 Then intMaxPactorLevel = 2

        ' US ham sites get the band files rewritten and network parameters re-registered. The two
        ' older update markers are removed and the third is set.
        If IsUSham(strSiteCallsign) Then
            blnPactorBusy = False
            File.WriteAllText(strDataDirectory & "AllowedFrequencies.txt", strUSHamDigitalBands)
            File.WriteAllText(strDataDirectory & "P3P4Frequencies.txt", strAutoTransmitBands)
            RegisterNetworkParameters()
            objINIFile.DeleteKey("Properties", "Updated US Ham")
            objINIFile.DeleteKey("Properties", "Updated US Ham 2")
            objINIFile.WriteBoolean("Properties", "Updated US Ham 3", True)
        Else
            ' Non-US sites are set to level 4. Busy detection is forced on for non-ham users. For
            ' ham users it is cleared only when blnAllowPactorBusy is off.
            intMaxPactorLevel = 4
            If HamUser() Then
                If blnAllowPactorBusy = False Then blnPactorBusy = False
            Else
                blnPactorBusy = True
            End If
        End If

        ' A US ham site in Normal mode becomes RadioOnlyIfNoInternet. Every other mode except
        ' RadioOnlyIfNoInternet, including a US site in a non-Normal mode, becomes
        ' HoldForInternet.
        If IsUSham(strSiteCallsign) And enmOperatingMode = OperatingMode.Normal Then
            enmOperatingMode = OperatingMode.RadioOnlyIfNoInternet
        Else
            If enmOperatingMode <> OperatingMode.RadioOnlyIfNoInternet Then enmOperatingMode = OperatingMode.HoldForInternet
        End If

        enmHFForwardMode = HFForwardMode.RadioNetwork
        blnAutoNetworkEnable = True
        blnAutoNetFileGen = True
        blnEnableForwardToCMS = True
        blnAutoForwardToCMS = True

        blnAutoCheckBusy = True
        blnAllowAutoForward = True
        blnUpdateNotify = False
        blnTrimodeAutoControl = True

        objINIFile.WriteInteger("Properties", "HF Forwarding Mode", CInt(enmHFForwardMode))
        objINIFile.WriteInteger("Properties", "OperatingMode", CInt(enmOperatingMode))
        objINIFile.WriteBoolean("Properties", "Automatic Operation", blnAutoNetworkEnable)
        objINIFile.WriteBoolean("Properties", "Auto generate network files", blnAutoNetFileGen)
        objINIFile.WriteBoolean("Properties", "Enable forward to CMS", blnEnableForwardToCMS)
        objINIFile.WriteBoolean("Properties", "Automatic Busy Check", blnAutoCheckBusy)

        objINIFile.WriteBoolean("Properties", "Trimode automatic control", blnTrimodeAutoControl)
        objINIFile.WriteBoolean("Properties", "Auto forward to a CMS", blnAutoForwardToCMS)
        objINIFile.WriteBoolean("Properties", "Update Notify", blnUpdateNotify)

        objINIFile.WriteBoolean("Properties", "Configured Hybrid Node", True)

        objINIFile.WriteBoolean("Properties", "Pactor Busy Detection", blnPactorBusy)
        objINIFile.WriteInteger("Properties", "Maximum Pactor Level", intMaxPactorLevel)
        objINIFile.WriteInteger("Properties", "Minimum Pactor Level", intMinPactorLevel)

        objINIFile.WriteBoolean("Properties", "Forward via Pactor", blnForwardViaPactor)
        objINIFile.WriteBoolean("Properties", "Forward via Vara", blnForwardViaVara)

        objINIFile.Flush()

        ' Published as "min;max", for example levels 1 and 4 give "1;4".
        Dim strPactorLevels As String = intMinPactorLevel.ToString & ";" & intMaxPactorLevel.ToString
        objRouting.SetNetworkParameter(strBaseCallsign, strPassword, "PactorLevels", strPactorLevels)

        Dim strForwardingProtocols As String = ""
        ' The protocol string is "P", "V", "PV" or "" depending on the two forwarding flags.
        If blnForwardViaPactor Then strForwardingProtocols = strForwardingProtocols & "P"
        If blnForwardViaVara Then strForwardingProtocols = strForwardingProtocols & "V"
        objRouting.SetNetworkParameter(strBaseCallsign, strPassword, "ForwardingProtocols", strForwardingProtocols)

        ConfigureTrimodeForRMSRelay(strTrimodeFolder)

        ' These flags are only set here, so the version record and the operating mode are posted
        ' later by whatever code reads them.
        blnPostVersionRecord = True
        blnSetOperatingMode = True

        RoutingLog("Configured station to operate as a hybrid network node")

        SchedulePropagationUpdate(intPropagationBuildDelaySeconds)

    End Sub

    ''' <summary>
    ''' True only when both "RMS Trimode.ini" and "RMS Trimode.exe" exist in strTrimodeFolder, which
    ''' must end with a path separator.
    ''' </summary>
    Public Function IsTrimodeAvailable() As Boolean

        Dim objTrimodeFile As INIFile

        objTrimodeFile = OpenTrimodeIniFile(strTrimodeFolder, True)
        If objTrimodeFile Is Nothing Then
            Return False
        Else
            Dim strTrimodeProgram As String = strTrimodeFolder & "RMS Trimode.exe"
            If Not File.Exists(strTrimodeProgram) Then
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Tries up to five times, one second apart, to open the Trimode INI file. The Pactor and Vara
    ''' enabled flags it reads are stored in globals, and forwarding over a disabled protocol is
    ''' switched off.
    ''' </summary>
    Public Function IsForwardingProtocolAvailable() As Boolean

        Dim objTrimodeFile As INIFile
        Dim blnOpenTrimodeFile As Boolean = False

        For i = 1 To 5

            objTrimodeFile = OpenTrimodeIniFile(strTrimodeFolder, True)

            If objTrimodeFile IsNot Nothing Then
                blnOpenTrimodeFile = True
                blnPactorEnabled = objTrimodeFile.GetBoolean("Pactor TNC", "Enabled", False)
                If blnPactorEnabled = False Then blnForwardViaPactor = False
                blnVaraEnabled = objTrimodeFile.GetBoolean("Vara TNC", "Enabled", False)
                If blnVaraEnabled = False Then blnForwardViaVara = False
                ' True as soon as either TNC is enabled. When both are disabled the loop ends at
                ' once, and blnPactorEnabled (then False) is returned below.
                If blnPactorEnabled Or blnVaraEnabled Then
                    Return True
                Else
                    objTrimodeFile = Nothing
                    Exit For
                End If
            Else
                Thread.Sleep(1000)
            End If

        Next

        If blnOpenTrimodeFile = False Then
            RoutingLog("Unable to open Trimode.ini file: " & strTrimodeFolder & "RMS Trimode.ini")
            Return False
        Else
            Return blnPactorEnabled
        End If

    End Function

    ''' <summary>
    ''' Clears both selected-RMS settings and their data files. Registration, routing setup and the
    ''' RMS-to-CMS check then run with the cleared state, and the INI changes are flushed last.
    ''' </summary>
    Public Sub ServiceCodeChanged()

        blnRoForwardToSelectedRMS = False
        objINIFile.WriteBoolean("Properties", "Radio-only Forward to selected RMS", blnRoForwardToSelectedRMS)
        SetExcludedRMS("")
        Try
            ' File.Delete does not throw for a missing file, so the empty Catch only covers other
            ' failures such as access errors.
            File.Delete(strDataDirectory & "BlockedRMS.txt")
        Catch
        End Try

        blnForwardToSelectedRMS = False
        objINIFile.WriteBoolean("Properties", "Forward to selected RMS", blnForwardToSelectedRMS)
        lstRMStoCMS = New List(Of String)
        Try
            File.Delete(strDataDirectory & "SelectedRMStoCMS.dat")
        Catch
        End Try

        RegisterNetworkParameters()
        SetUpRoutingInformation()

        ForceRMStoCMSCheck()

        objINIFile.Flush()

    End Sub

    ''' <summary>
    ''' Makes sure Trimode's INI file has "Use RMS Relay" set. It then warns when Trimode's relay
    ''' host differs from the IP this relay listens on. Post office mode is left untouched.
    ''' </summary>
    Public Sub ConfigureTrimodeForRMSRelay(ByVal strTrimodeFolder As String, Optional ByVal blnRestartTrimode As Boolean = True)

        If enmOperatingMode = OperatingMode.PostOffice Then Exit Sub

        Dim objTrimodeFile As INIFile
        objTrimodeFile = OpenTrimodeIniFile(strTrimodeFolder, True)

        If objTrimodeFile Is Nothing Then Exit Sub

        ' The file is first opened read-only. Trimode is stopped before the flag is written, and
        ' the file is reopened writable and reloaded so the change is made to the current
        ' contents.
        If objTrimodeFile.GetBoolean("Site Properties", "Use RMS Relay", False) = False Then
            objTrimodeFile = Nothing
            StopTrimode("Configure for RMS Relay", False)
            Thread.Sleep(1000)
            objTrimodeFile = OpenTrimodeIniFile(strTrimodeFolder)
            objTrimodeFile.Load(True)
            objTrimodeFile.WriteBoolean("Site Properties", "Use RMS Relay", True)
            objTrimodeFile.Flush()
            RoutingLog("Set flag in RMS Trimode.ini file to tell it to use RMS Relay")
            ' Trimode is restarted only when automatic Trimode control is on and the caller allows
            ' a restart.
            If blnTrimodeAutoControl And blnRestartTrimode Then
                StartTrimode()
            End If
        End If

        ' A mismatch is logged to the routing log and also reported through Exception, but it is
        ' not corrected.
        Dim strTrimodeRelayHost As String = objTrimodeFile.GetString("Site Properties", "RMS Relay Host", "")
        If CompareIP(strTrimodeRelayHost, strIncomingConnectionIP) = False Then
            RoutingLog("Trimode is trying to connect to RMS Relay at IP " & strTrimodeRelayHost & " but Relay is listening on " & strIncomingConnectionIP)
            Exception("Trimode is trying to connect to RMS Relay at IP " & strTrimodeRelayHost & " but Relay is listening on " & strIncomingConnectionIP, False)
        End If

        objTrimodeFile = Nothing

    End Sub

    ''' <summary>
    ''' Scans channel entries "Mode 1" to "Mode 8". A channel counts only when its mode has a bit
    ''' from ChanMode_BitFlags. The result is True if any counted channel also has a bit of
    ''' intModeFlag.
    ''' </summary>
    Private Function CheckTrimodeChannelMode(ByVal objTrimodeFile As INIFile, ByVal intModeFlag As Integer) As Boolean

        For i = 1 To 8
            Dim intMode As Integer = objTrimodeFile.GetInteger("Channels", "Mode " & i.ToString, 0)
            If (intMode And ChanMode_BitFlags) <> 0 Then
                If (intMode And intModeFlag) <> 0 Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Returns Nothing when the INI file does not exist, so callers must check for Nothing before
    ''' use.
    ''' </summary>
    Public Function OpenTrimodeIniFile(ByVal strTrimodeFolder As String, Optional ByVal blnReadOnly As Boolean = False) As INIFile

        Dim objTrimodeFile As INIFile
        Dim strIniFileName As String = strTrimodeFolder & "RMS Trimode.ini"

        If Not File.Exists(strIniFileName) Then Return Nothing

        objTrimodeFile = New INIFile(strIniFileName, True, blnReadOnly)

        Return objTrimodeFile

    End Function

    ''' <summary>
    ''' Records the process ID and UTC start time and waits two more seconds before returning True.
    ''' If Trimode is already running, its existing process ID is adopted and the start time is
    ''' reset.
    ''' </summary>
    Public Function StartTrimode() As Boolean

        intTrimodeProcessID = StartProgram(strTrimodeFolder & "RMS Trimode.exe", blnTrimodeMinimize)
        If intTrimodeProcessID <> -1 Then
            dttTrimodeStartTime = DateTime.UtcNow
            Thread.Sleep(2000)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns the process ID of a matching instance that is already running, without starting
    ''' another. Otherwise it launches the program with the "nosplash" argument, waiting up to one
    ''' second, and returns the Shell result or -1.
    ''' </summary>
    Private Function StartProgram(ByVal strProgramName As String, ByVal blnMinimize As Boolean) As Integer

        Dim intResult As Integer

        RoutingLog("Starting " & strProgramName)

        intResult = IsProgramRunning(strProgramName)
        If intResult <> -1 Then
            Return intResult
        End If

        Try
            If blnMinimize Then
                intResult = Shell(strProgramName & " nosplash", AppWinStyle.MinimizedFocus, True, 1000)
            Else
                intResult = Shell(strProgramName & " nosplash", AppWinStyle.NormalFocus, True, 1000)
            End If
        Catch
        End Try

        ' intResult still holds -1 from the running check when Shell throws, so a failed launch is
        ' reported here. After a successful launch the method waits five seconds.
        If intResult <> -1 Then
            RoutingLog("Successfully started " & strProgramName)
            Thread.Sleep(5000)
        Else
            RoutingLog("Failed to start " & strProgramName)
        End If

        Return intResult

    End Function

    Public Function IsTrimodeRunning() As Boolean

        Return (IsProgramRunning(strTrimodeFolder & "RMS Trimode.exe") <> -1)

    End Function

    ''' <summary>
    ''' Returns the ID of another process with the same file name, ignoring case and extension,
    ''' whose image path matches strProgramFile or lies in a "\BIN\" folder, or -1 when none is
    ''' found.
    ''' </summary>
    Private Function IsProgramRunning(ByVal strProgramFile As String) As Integer

        Dim strFile As String
        Dim intPos As Integer
        Dim intStep As Integer
        Dim intCurrentPID As Integer

        intStep = 0

        ' A path with no backslash before its file name is treated as not running.
        intPos = strProgramFile.LastIndexOf("\"c)
        If intPos > 0 Then
            strFile = strProgramFile.Substring(intPos + 1).ToUpper
        Else
            Return -1
        End If

        intPos = strFile.IndexOf("."c)
        If intPos > 0 Then
            strFile = strFile.Substring(0, intPos)
        End If

        intCurrentPID = System.Diagnostics.Process.GetCurrentProcess.Id
        Dim objProcesses As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcesses

        Try

            intStep = 1

            For Each objProcess As System.Diagnostics.Process In objProcesses

                intStep = 2

                ' The current process is excluded, so the relay never matches itself.
                If objProcess.ProcessName.ToUpper = strFile And objProcess.Id <> intCurrentPID Then
                    intStep = 3
                    ' Reading MainModule can throw for processes this one cannot inspect. Any
                    ' exception ends the scan and -1 is returned, with intStep showing how far the
                    ' loop got.
                    Dim blnInBinFolder As Boolean = (objProcess.MainModule.FileVersionInfo.FileName.ToUpper.Contains("\BIN\"))

                    If objProcess.MainModule.FileVersionInfo.FileName.ToUpper = strProgramFile.ToUpper Or blnInBinFolder Then

                        Return objProcess.Id

                    End If

                End If

            Next

        Catch

            Exception("[IsProgramRunning] " & intStep.ToString & " Checking if program is running " & strProgramFile & " - " & Err.Description, False)

        End Try

        Return -1

    End Function

    Public Function KillTrimode() As Boolean

        RoutingLog("Killing Trimode")

        StopProgram(strTrimodeFolder & "RMS Trimode.exe")

        ' The stored ID is reset to -1 so later code does not treat the stopped process as
        ' running.
        intTrimodeProcessID = -1

    End Function

    ''' <summary>
    ''' True only when the message's .mime file existed and was deleted. A missing file or a delete
    ''' error, which is logged, gives False.
    ''' </summary>
    Public Function DeleteMimeFile(ByVal strMessageId As String) As Boolean

        Dim blnDeleteOK As Boolean = False

        Try
            If File.Exists(strMessageDirectory & strMessageId & ".mime") Then
                File.Delete(strMessageDirectory & strMessageId & ".mime")
                blnDeleteOK = True
            End If
        Catch ex As Exception
            Exception("[DeleteMimeFile] " & Err.Description, False)
        End Try

        Return blnDeleteOK

    End Function

End Module
