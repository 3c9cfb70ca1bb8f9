Partial Public Module Globals

#Region "Threads"

    ''' <summary>
    ''' Aborts the thread if it is running and clears the caller's reference. A thread never aborts
    ''' itself here: called from the thread it names, only the reference is cleared.
    ''' </summary>
    Public Sub KillThread(ByRef thrThread As System.Threading.Thread)
        Dim thrTarget As System.Threading.Thread = thrThread
        thrThread = Nothing
        If thrTarget Is Nothing OrElse thrTarget Is System.Threading.Thread.CurrentThread Then Exit Sub
        Try
            If thrTarget.IsAlive Then thrTarget.Abort()
        Catch ex As System.Exception
            Exception("[KillThread] " & thrTarget.Name & ": " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Names of the objects CheckObjReferences has already reported missing, so a check that runs
    ''' on every timer tick reports each one once until it is back.
    ''' </summary>
    Private lstMissingObjReferences As New List(Of String)

    ''' <summary>
    ''' Checks the shared objects the program creates at start-up. The message trace and the syslog
    ''' writer, which need nothing to be built, are created again when missing; any other missing
    ''' object is logged with strWhere, the place of the check.
    ''' </summary>
    Public Sub CheckObjReferences(ByVal strWhere As String)
        Try
            CheckObjReference("objMessageTrace", objMessageTrace IsNot Nothing, strWhere)
            If objMessageTrace Is Nothing Then objMessageTrace = New MessageTrace
            CheckObjReference("objLogging", objLogging IsNot Nothing, strWhere)
            If objLogging Is Nothing Then objLogging = New SyslogLib.Syslog
            CheckObjReference("objINIFile", objINIFile IsNot Nothing, strWhere)
            CheckObjReference("objRouting", objRouting IsNot Nothing, strWhere)
            CheckObjReference("objWL2KInterop", objWL2KInterop IsNot Nothing, strWhere)
            If blnFinishedInitialization Then CheckObjReference("objLocalDatabase", objLocalDatabase IsNot Nothing, strWhere)
        Catch ex As System.Exception
            Exception("[CheckObjReferences] " & strWhere & ": " & ex.Message, False)
        End Try
    End Sub

    Private Sub CheckObjReference(ByVal strName As String, ByVal blnPresent As Boolean, ByVal strWhere As String)
        SyncLock lstMissingObjReferences
            If blnPresent Then
                lstMissingObjReferences.Remove(strName)
            ElseIf Not lstMissingObjReferences.Contains(strName) Then
                lstMissingObjReferences.Add(strName)
                Exception("[CheckObjReferences] " & strName & " is Nothing (" & strWhere & ")", False)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' True when the exception, or one it wraps, is the ThreadAbortException of an aborted thread.
    ''' </summary>
    Public Function IsThreadAbortException(ByVal ex As System.Exception) As Boolean
        Do While ex IsNot Nothing
            If TypeOf ex Is System.Threading.ThreadAbortException Then Return True
            ex = ex.InnerException
        Loop
        Return False
    End Function

    ''' <summary>
    ''' A Boolean shared between threads, kept in an Integer (0 or 1) that is read and written with
    ''' Interlocked, so every thread sees the latest value.
    ''' </summary>
    Public Function ReadInterlockedBoolean(ByRef intFlag As Integer) As Boolean
        Return System.Threading.Interlocked.CompareExchange(intFlag, 0, 0) <> 0
    End Function

    Public Sub WriteInterlockedBoolean(ByRef intFlag As Integer, ByVal blnValue As Boolean)
        System.Threading.Interlocked.Exchange(intFlag, If(blnValue, 1, 0))
    End Sub

#End Region

#Region "Time and format"

    ''' <summary>
    ''' "yyyy/MM/dd HH:mm:ss" in UTC (local time when blnLocalTime), as the libraries' logs write it.
    ''' </summary>
    Public Function Timestamp(Optional ByVal blnLocalTime As Boolean = False) As String
        Dim dttNow As Date = If(blnLocalTime, Date.Now, Date.UtcNow)
        Return dttNow.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Timestamp for people to read: the UTC time is marked " UTC".
    ''' </summary>
    Public Function TimestampEx(Optional ByVal blnLocalTime As Boolean = False) As String
        If blnLocalTime Then Return Timestamp(True)
        Return Timestamp(False) & " UTC"
    End Function

    ''' <summary>
    ''' "yyyy/MM/dd HH:mm", the form of the B2 message "Date:" and "X-Cancel:" lines; blnSeconds
    ''' adds ":ss".
    ''' </summary>
    Public Function FormatDate(ByVal dttDate As Date, ByVal blnSeconds As Boolean) As String
        Return dttDate.ToString(If(blnSeconds, "yyyy/MM/dd HH:mm:ss", "yyyy/MM/dd HH:mm"), System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' As FormatDate with dashes: "yyyy-MM-dd HH:mm".
    ''' </summary>
    Public Function FormatDateDash(ByVal dttDate As Date, ByVal blnSeconds As Boolean) As String
        Return dttDate.ToString(If(blnSeconds, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm"), System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The 14-digit network time "yyyyMMddHHmmss" the libraries use; without a date (or with the
    ''' default date) it is the current UTC time.
    ''' </summary>
    Public Function FormatNetTime(Optional ByVal dttDateTime As Date = Nothing) As String
        If dttDateTime = Date.MinValue Then dttDateTime = Date.UtcNow
        Return FormatNetworkDate(dttDateTime)
    End Function

    ''' <summary>
    ''' The date as "yyyyMMddHHmmss", written as given.
    ''' </summary>
    Public Function FormatNetworkDate(ByVal dttDate As Date) As String
        Return dttDate.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads "yyyyMMddHHmmss" as a UTC date. Any other text gives dttDefault; a non-empty strCaller
    ''' also logs it.
    ''' </summary>
    Public Function ParseNetworkDate(ByVal strDate As String, ByVal dttDefault As Date, ByVal strCaller As String) As Date
        Dim dttResult As Date
        If strDate IsNot Nothing AndAlso Date.TryParseExact(strDate.Trim, "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture,
                                                            System.Globalization.DateTimeStyles.None, dttResult) Then
            Return Date.SpecifyKind(dttResult, DateTimeKind.Utc)
        End If
        If strCaller <> "" Then Exception("[ParseNetworkDate] " & strCaller & ": invalid date '" & strDate & "'", False)
        Return dttDefault
    End Function

    ''' <summary>
    ''' Normalises a year-first date such as "2024/1/5 9:07" to "2024/01/05 09:07" before it is
    ''' parsed. Other text is returned trimmed.
    ''' </summary>
    Public Function ReformatDate(ByVal strDate As String) As String
        strDate = If(strDate, "").Trim
        Dim objMatch As System.Text.RegularExpressions.Match =
            System.Text.RegularExpressions.Regex.Match(strDate, "^(\d{4})/(\d{1,2})/(\d{1,2})(?:\s+(\d{1,2}):(\d{1,2})(?::(\d{1,2}))?)?$")
        If Not objMatch.Success Then Return strDate

        Dim strResult As String = objMatch.Groups(1).Value & "/" & objMatch.Groups(2).Value.PadLeft(2, "0"c) & "/" & objMatch.Groups(3).Value.PadLeft(2, "0"c)
        If objMatch.Groups(4).Success Then
            strResult &= " " & objMatch.Groups(4).Value.PadLeft(2, "0"c) & ":" & objMatch.Groups(5).Value.PadLeft(2, "0"c)
            If objMatch.Groups(6).Success Then strResult &= ":" & objMatch.Groups(6).Value.PadLeft(2, "0"c)
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' An RFC 5322 (822) date in UTC, e.g. "Wed, 31 Jan 2024 14:05:00 +0000". A local date is
    ''' converted; a date of unspecified kind is taken as UTC, as the program keeps message dates.
    ''' </summary>
    Public Function DateToRFC822Date(ByVal dttDate As Date) As String
        If dttDate.Kind = DateTimeKind.Local Then dttDate = dttDate.ToUniversalTime
        Return dttDate.ToString("ddd, dd MMM yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " +0000"
    End Function

    ''' <summary>
    ''' Reads an RFC 5322 date ("[Day,] d Mon yyyy HH:mm[:ss] zone", with a numeric zone or one of
    ''' the RFC 822 zone names) and returns it in UTC. Text that is not such a date gives the current
    ''' UTC time.
    ''' </summary>
    Public Function RFC822DateToDate(ByVal strDate As String) As Date
        Try
            Dim strText As String = System.Text.RegularExpressions.Regex.Replace(If(strDate, ""), "\([^)]*\)", " ")
            If strText.Contains(",") Then strText = strText.Substring(strText.IndexOf(","c) + 1)
            Dim strParts() As String = strText.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If strParts.Length > 0 AndAlso Not Char.IsDigit(strParts(0)(0)) Then strParts = strParts.Skip(1).ToArray    ' a day name without comma
            If strParts.Length < 4 Then Return Date.UtcNow

            Dim strMonths() As String = {"JAN", "FEB", "MAR", "APR", "MAY", "JUN", "JUL", "AUG", "SEP", "OCT", "NOV", "DEC"}
            Dim intDay As Integer = CInt(strParts(0))
            Dim intMonth As Integer = Array.IndexOf(strMonths, strParts(1).ToUpper.Substring(0, Math.Min(3, strParts(1).Length))) + 1
            Dim intYear As Integer = CInt(strParts(2))
            If intMonth = 0 Then Return Date.UtcNow
            If intYear < 50 Then intYear += 2000 Else If intYear < 1000 Then intYear += 1900

            Dim strTime() As String = strParts(3).Split(":"c)
            Dim dttResult As New Date(intYear, intMonth, intDay, CInt(strTime(0)), CInt(strTime(1)), If(strTime.Length > 2, CInt(strTime(2)), 0), DateTimeKind.Utc)

            Dim intOffsetMinutes As Integer = 0
            If strParts.Length > 4 Then
                Dim strZone As String = strParts(4).ToUpper
                If strZone.Length = 5 AndAlso (strZone(0) = "+"c OrElse strZone(0) = "-"c) Then
                    intOffsetMinutes = CInt(strZone.Substring(1, 2)) * 60 + CInt(strZone.Substring(3, 2))
                    If strZone(0) = "-"c Then intOffsetMinutes = -intOffsetMinutes
                Else
                    Select Case strZone
                        Case "EDT" : intOffsetMinutes = -4 * 60
                        Case "EST", "CDT" : intOffsetMinutes = -5 * 60
                        Case "CST", "MDT" : intOffsetMinutes = -6 * 60
                        Case "MST", "PDT" : intOffsetMinutes = -7 * 60
                        Case "PST" : intOffsetMinutes = -8 * 60
                    End Select
                End If
            End If
            Return dttResult.AddMinutes(-intOffsetMinutes)
        Catch
            Return Date.UtcNow
        End Try
    End Function

    ''' <summary>
    ''' Time since the program started, e.g. "2d 05:17" (days, hours:minutes).
    ''' </summary>
    Public Function GetUptime() As String
        Dim tsUptime As TimeSpan = Date.UtcNow - objUpTime
        Return tsUptime.Days.ToString & "d " & tsUptime.Hours.ToString("00") & ":" & tsUptime.Minutes.ToString("00")
    End Function

    Public Function GetWindowsVersion() As String
        Return Environment.OSVersion.VersionString & If(Environment.Is64BitOperatingSystem, " (64-bit)", " (32-bit)")
    End Function

    ''' <summary>
    ''' Spreads the stations' daily jobs (times in minutes after midnight) over the hour the sysop
    ''' chose: the hour is kept and the minute comes from the base callsign, the same for every
    ''' call. Randomizing a result again gives the same result, so a saved time does not drift when
    ''' it is saved and loaded again. Without a callsign the time is kept.
    ''' </summary>
    Public Function RandomizeIntegerTime(ByVal intMinutes As Integer) As Integer
        intMinutes = ((intMinutes Mod 1440) + 1440) Mod 1440
        Dim strCallsign As String = If(strBaseCallsign, "").Trim.ToUpper
        If strCallsign = "" Then Return intMinutes

        Dim intHash As Integer = 0
        For intIndex As Integer = 0 To strCallsign.Length - 1
            intHash = (intHash * 31 + AscW(strCallsign(intIndex))) Mod 100003
        Next
        Return (intMinutes \ 60) * 60 + intHash Mod 60
    End Function

    ''' <summary>
    ''' Reads an interval such as "30 Minutes", "1 Hour" or "24 Hours" as seconds. "Disabled" is 0;
    ''' a number without unit counts as minutes; text that is not an interval gives 0.
    ''' </summary>
    Public Function ParseInterval(ByVal strInterval As String) As Integer
        Dim objMatch As System.Text.RegularExpressions.Match =
            System.Text.RegularExpressions.Regex.Match(If(strInterval, "").Trim.ToUpper, "^(\d+)\s*([A-Z]*)$")
        If Not objMatch.Success Then Return 0

        Dim intValue As Integer
        If Not Integer.TryParse(objMatch.Groups(1).Value, intValue) Then Return 0
        Dim strUnit As String = objMatch.Groups(2).Value
        If strUnit = "" OrElse strUnit.StartsWith("MIN") Then Return intValue * 60
        If strUnit.StartsWith("H") Then Return intValue * 3600
        If strUnit.StartsWith("D") Then Return intValue * 86400
        If strUnit.StartsWith("S") Then Return intValue
        Return 0
    End Function

    ''' <summary>
    ''' Seconds as the interval texts of the polling lists: 0 is "Disabled", whole hours "1 Hour" or
    ''' "N Hours", whole minutes "N Minutes", else "N Seconds".
    ''' </summary>
    Public Function FormatIntervalText(ByVal intSeconds As Integer) As String
        If intSeconds <= 0 Then Return "Disabled"
        If intSeconds Mod 3600 = 0 Then Return PluralUnit(intSeconds \ 3600, "Hour")
        If intSeconds Mod 60 = 0 Then Return PluralUnit(intSeconds \ 60, "Minute")
        Return PluralUnit(intSeconds, "Second")
    End Function

    Private Function PluralUnit(ByVal intCount As Integer, ByVal strUnit As String) As String
        Return intCount.ToString & " " & strUnit & If(intCount = 1, "", "s")
    End Function

    ''' <summary>
    ''' Reads a number written with "." or "," as decimal separator. Text that is not a number
    ''' throws (INIFile.GetDouble then uses its default); a non-empty strCaller also logs it.
    ''' </summary>
    Public Function ConvertStringToDouble(ByVal strValue As String, ByVal strCaller As String) As Double
        Dim dblValue As Double
        Dim strNumber As String = If(strValue, "").Trim.Replace(".", strDecimalSeparator).Replace(",", strDecimalSeparator)
        If Double.TryParse(strNumber, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture, dblValue) Then Return dblValue

        If strCaller <> "" Then Exception("[ConvertStringToDouble] " & strCaller & ": '" & strValue & "' is not a number", False)
        Throw New FormatException("'" & strValue & "' is not a number")
    End Function

#End Region

#Region "Text and bytes"

    ''' <summary>
    ''' One byte per character (ISO-8859-1), so binary protocol data survives a round trip through
    ''' a String. A character above 255 becomes "?".
    ''' </summary>
    Public Function GetBytes(ByVal strText As String) As Byte()
        If strText Is Nothing Then Return New Byte() {}
        Dim bytResult(strText.Length - 1) As Byte
        For intIndex As Integer = 0 To strText.Length - 1
            Dim intChar As Integer = AscW(strText(intIndex))
            bytResult(intIndex) = If(intChar > 255, CByte(63), CByte(intChar))
        Next
        Return bytResult
    End Function

    ''' <summary>
    ''' One character per byte (ISO-8859-1) from intStart; intLength -1 (or more than is left)
    ''' takes the rest of the array.
    ''' </summary>
    Public Function GetString(ByVal bytData As Byte(), ByVal intStart As Integer, ByVal intLength As Integer) As String
        If bytData Is Nothing OrElse intStart < 0 OrElse intStart >= bytData.Length Then Return ""
        If intLength < 0 OrElse intLength > bytData.Length - intStart Then intLength = bytData.Length - intStart
        Dim chrResult(intLength - 1) As Char
        For intIndex As Integer = 0 To intLength - 1
            chrResult(intIndex) = ChrW(bytData(intStart + intIndex))
        Next
        Return New String(chrResult)
    End Function

    ''' <summary>
    ''' The bare address of "Name &lt;address&gt;", "&lt;address&gt;" or "address", without quotes,
    ''' control characters and surrounding spaces. An "SMTP:" prefix is kept (LocalAddress reads it).
    ''' </summary>
    Public Function CleanEmailAddress(ByVal strAddress As String) As String
        Dim strResult As String = If(strAddress, "")
        Dim intOpen As Integer = strResult.LastIndexOf("<"c)
        If intOpen >= 0 Then
            Dim intClose As Integer = strResult.IndexOf(">"c, intOpen)
            If intClose > intOpen Then strResult = strResult.Substring(intOpen + 1, intClose - intOpen - 1)
        End If
        Dim sbdResult As New StringBuilder
        For Each chrChar As Char In strResult
            If Not Char.IsControl(chrChar) AndAlso chrChar <> """"c AndAlso chrChar <> "<"c AndAlso chrChar <> ">"c Then sbdResult.Append(chrChar)
        Next
        Return sbdResult.ToString.Trim
    End Function

    ''' <summary>
    ''' Every run of white space becomes one space, and the ends are trimmed.
    ''' </summary>
    Public Function CleanSpaces(ByVal strText As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(If(strText, ""), "\s+", " ").Trim
    End Function

    ''' <summary>
    ''' Doubles single quotes, for a value written inside '...' in the given SQL text.
    ''' </summary>
    Public Function StringToSQL(ByVal strText As String) As String
        Return If(strText, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' The part after the last "\" or "/", so no folder names are kept.
    ''' </summary>
    Public Function StripFolderInfo(ByVal strName As String) As String
        If strName Is Nothing Then Return ""
        Return strName.Substring(strName.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
    End Function

    ''' <summary>
    ''' Makes an attachment name received from another station safe to save: no folders, no
    ''' characters Windows refuses in names (each becomes "_"), no leading or trailing dots or
    ''' spaces, no device name such as CON or LPT1, at most 255 characters. An empty result is
    ''' "attachment".
    ''' </summary>
    Public Function SanitizeReceivedAttachmentFileName(ByVal strFileName As String) As String
        Dim sbdName As New StringBuilder
        For Each chrChar As Char In StripFolderInfo(strFileName)
            If Char.IsControl(chrChar) OrElse "<>:""/\|?*".IndexOf(chrChar) >= 0 Then
                sbdName.Append("_"c)
            Else
                sbdName.Append(chrChar)
            End If
        Next
        Dim strName As String = sbdName.ToString.Trim(" "c, "."c)
        If strName.Length > 255 Then strName = strName.Substring(0, 255).TrimEnd(" "c, "."c)

        Dim strBase As String = strName
        If strBase.Contains(".") Then strBase = strBase.Substring(0, strBase.IndexOf("."c))
        If System.Text.RegularExpressions.Regex.IsMatch(strBase, "^(CON|PRN|AUX|NUL|COM[0-9]|LPT[0-9])$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then strName = "_" & strName

        If strName = "" Then strName = "attachment"
        Return strName
    End Function

#End Region

#Region "Files"

    ''' <summary>
    ''' The whole text of a file (UTF-8 unless the file has another byte order mark), read without
    ''' blocking writers. A missing or unreadable file gives "".
    ''' </summary>
    Public Function ReadFileText(ByVal strFileName As String) As String
        Try
            If Not File.Exists(strFileName) Then Return ""
            Using objStream As New FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using objReader As New StreamReader(objStream, Encoding.UTF8, True)
                    Return objReader.ReadToEnd
                End Using
            End Using
        Catch ex As System.Exception
            Exception("[ReadFileText] " & strFileName & ": " & ex.Message, False)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Replaces the file with the text (UTF-8 without byte order mark).
    ''' </summary>
    Public Sub WriteFileText(ByVal strFileName As String, ByVal strText As String)
        Try
            File.WriteAllText(strFileName, If(strText, ""), New UTF8Encoding(False))
        Catch ex As System.Exception
            Exception("[WriteFileText] " & strFileName & ": " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the text to the end of the file, creating it when needed. Errors are thrown to the
    ''' caller.
    ''' </summary>
    Public Sub AppendFileText(ByVal strFileName As String, ByVal strText As String)
        File.AppendAllText(strFileName, If(strText, ""), New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' The bytes of a file, read without blocking writers. Errors (e.g. a missing file) are thrown
    ''' to the caller.
    ''' </summary>
    Public Function ReadFileBytes(ByVal strFileName As String) As Byte()
        Using objStream As New FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Dim bytData(CInt(objStream.Length) - 1) As Byte
            Dim intRead As Integer = 0
            Do While intRead < bytData.Length
                Dim intCount As Integer = objStream.Read(bytData, intRead, bytData.Length - intRead)
                If intCount = 0 Then Exit Do
                intRead += intCount
            Loop
            If intRead < bytData.Length Then ReDim Preserve bytData(intRead - 1)
            Return bytData
        End Using
    End Function

    ''' <summary>
    ''' Deletes the file if it exists; a failure is logged.
    ''' </summary>
    Public Sub DeleteFile(ByVal strFileName As String)
        Try
            If strFileName <> "" AndAlso File.Exists(strFileName) Then File.Delete(strFileName)
        Catch ex As System.Exception
            Exception("[DeleteFile] " & strFileName & ": " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the text (UTF-8) to a file of that name in the program's Temp folder and returns its
    ''' full name, or "" when it cannot be written. The caller deletes it.
    ''' </summary>
    Public Function CreateTempFile(ByVal strText As String, ByVal strFileName As String) As String
        Try
            Dim strFolder As String = strExecutionDirectory & "Temp\"
            If Not Directory.Exists(strFolder) Then Directory.CreateDirectory(strFolder)
            Dim strFullFileName As String = strFolder & StripFolderInfo(strFileName)
            File.WriteAllText(strFullFileName, If(strText, ""), New UTF8Encoding(False))
            Return strFullFileName
        Catch ex As System.Exception
            Exception("[CreateTempFile] " & strFileName & ": " & ex.Message, False)
            Return ""
        End Try
    End Function

#End Region

#Region "Frequencies and modes"

    ''' <summary>
    ''' Hertz as kilohertz text, e.g. 14109000 gives "14109.0" and 14109250 "14109.25"; 0 gives "".
    ''' </summary>
    Public Function HzToKHz(ByVal intHertz As Integer) As String
        If intHertz <= 0 Then Return ""
        Return (intHertz / 1000.0).ToString("0.0##", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Kilohertz text ("." or "," as decimal separator) as hertz; text that is not a number gives 0.
    ''' </summary>
    Public Function KHzToHz(ByVal strKHz As String) As Integer
        Dim dblKHz As Double
        If Double.TryParse(If(strKHz, "").Trim.Replace(",", "."), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dblKHz) AndAlso
           dblKHz > 0 AndAlso dblKHz < Integer.MaxValue / 1000.0 Then
            Return CInt(Math.Round(dblKHz * 1000))
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Drops a mode note from a channel or frequency text: a trailing "(...)" and the "#" marks of
    ''' channel lists, e.g. "14109.0# (P3)" gives "14109.0".
    ''' </summary>
    Public Function StripMode(ByVal strText As String) As String
        Dim strResult As String = If(strText, "").Trim
        If strResult.EndsWith(")") AndAlso strResult.LastIndexOf("("c) > 0 Then strResult = strResult.Substring(0, strResult.LastIndexOf("("c))
        Return strResult.Replace("#", "").Trim
    End Function

    ''' <summary>
    ''' A channel-list frequency in kHz (e.g. "14109#") in the form HzToKHz writes ("14109.0").
    ''' Text that is not a frequency is returned trimmed.
    ''' </summary>
    Public Function FormatFrequency(ByVal strFrequency As String) As String
        Dim intHertz As Integer = KHzToHz(StripMode(strFrequency))
        If intHertz = 0 Then Return If(strFrequency, "").Trim
        Return HzToKHz(intHertz)
    End Function

    ''' <summary>
    ''' The name of a connection mode number as routing and the HF interface use them: 1 to 4 for
    ''' Pactor 1 to 4, 8 for Robust Packet, 9 for VARA.
    ''' </summary>
    Public Function PactorLevelToText(ByVal intLevel As Integer) As String
        Select Case intLevel
            Case 1 To 4
                Return "Pactor " & intLevel.ToString
            Case 8
                Return "Robust Packet"
            Case 9
                Return "VARA"
            Case Else
                Return "Mode " & intLevel.ToString
        End Select
    End Function

#End Region

#Region "Callsigns and addresses"

    ''' <summary>
    ''' A radio callsign with optional SSID: 3 to 12 characters in all; the base only letters and
    ''' digits, with at least one of each (a tactical address has no digit); an SSID of 0 to 15.
    ''' Case is ignored.
    ''' </summary>
    Public Function IsValidCallsign(ByVal strCallsign As String) As Boolean
        If strCallsign Is Nothing Then Return False
        strCallsign = strCallsign.Trim.ToUpper
        If strCallsign.Length < 3 Or strCallsign.Length > 12 Then Return False

        Dim strParts() As String = strCallsign.Split("-"c)
        If strParts.Length > 2 Then Return False
        If Not System.Text.RegularExpressions.Regex.IsMatch(strParts(0), "^(?=.*[A-Z])(?=.*[0-9])[A-Z0-9]{3,}$") Then Return False
        If strParts.Length = 2 Then
            Dim intSSID As Integer
            If Not System.Text.RegularExpressions.Regex.IsMatch(strParts(1), "^[0-9]{1,2}$") Then Return False
            intSSID = CInt(strParts(1))
            If intSSID > 15 Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A tactical address: 3 or more letters (no digits) with an optional "-" suffix of letters or
    ''' digits, 24 characters at most. Without blnAllowSystem the reserved system names
    ''' (SystemCallsign) are refused.
    ''' </summary>
    Public Function IsValidTacticalAddress(ByVal strAddress As String, Optional ByVal blnAllowSystem As Boolean = True) As Boolean
        If strAddress Is Nothing Then Return False
        strAddress = strAddress.Trim.ToUpper
        If strAddress.Length > 24 Then Return False

        Dim strParts() As String = strAddress.Split("-"c)
        If strParts.Length > 2 Then Return False
        If Not System.Text.RegularExpressions.Regex.IsMatch(strParts(0), "^[A-Z]{3,}$") Then Return False
        If strParts.Length = 2 AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(strParts(1), "^[A-Z0-9]+$") Then Return False
        If Not blnAllowSystem AndAlso SystemCallsign(strParts(0)) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The callsign without its "-SSID"; a tactical address is returned whole, since its "-" part
    ''' belongs to the name.
    ''' </summary>
    Public Function GetBaseCallsign(ByVal strCallsign As String) As String
        If strCallsign Is Nothing Then Return ""
        strCallsign = strCallsign.Trim
        If strCallsign = "" OrElse IsValidTacticalAddress(strCallsign, True) Then Return strCallsign
        Return strCallsign.Split("-"c)(0)
    End Function

    ''' <summary>
    ''' True when both texts name the same IP address ("localhost" counts as the loopback address,
    ''' an IPv4 address written as IPv6 as the IPv4 one). Texts that are not addresses are compared
    ''' as text, ignoring case.
    ''' </summary>
    Public Function CompareIP(ByVal strIP1 As String, ByVal strIP2 As String) As Boolean
        Dim objIP1 As System.Net.IPAddress = ParseCompareIP(strIP1)
        Dim objIP2 As System.Net.IPAddress = ParseCompareIP(strIP2)
        If objIP1 IsNot Nothing AndAlso objIP2 IsNot Nothing Then Return objIP1.Equals(objIP2)
        Return String.Equals(If(strIP1, "").Trim, If(strIP2, "").Trim, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ParseCompareIP(ByVal strIP As String) As System.Net.IPAddress
        Dim objIP As System.Net.IPAddress = Nothing
        strIP = If(strIP, "").Trim
        If strIP.Equals("localhost", StringComparison.OrdinalIgnoreCase) Then Return System.Net.IPAddress.Loopback
        If Not System.Net.IPAddress.TryParse(strIP, objIP) Then Return Nothing
        If objIP.IsIPv4MappedToIPv6 Then objIP = objIP.MapToIPv4
        Return objIP
    End Function

    ''' <summary>
    ''' Compares two secrets (passwords, hashes, challenge responses) exactly, in a time that does not
    ''' depend on where they differ. Nothing counts as "".
    ''' </summary>
    Public Function ConstantTimeEquals(ByVal strA As String, ByVal strB As String) As Boolean
        strA = If(strA, "")
        strB = If(strB, "")
        Dim intDiff As Integer = strA.Length Xor strB.Length
        Dim intLength As Integer = Math.Max(strA.Length, strB.Length)
        For intIndex As Integer = 0 To intLength - 1
            Dim intA As Integer = If(intIndex < strA.Length, AscW(strA(intIndex)), 0)
            Dim intB As Integer = If(intIndex < strB.Length, AscW(strB(intIndex)), 0)
            intDiff = intDiff Or (intA Xor intB)
        Next
        Return intDiff = 0
    End Function

#End Region

#Region "Form fields"

    ''' <summary>
    ''' True when the box holds a whole number from 0 to 2147483647 (spaces around it allowed).
    ''' Otherwise a message on the form says so, the box gets the focus with its text selected, and
    ''' the result is False, so the caller keeps the dialog open and saves nothing.
    ''' </summary>
    Public Function CheckNumericField(ByVal frmForm As Form, ByVal txtField As TextBox) As Boolean
        Dim intValue As Integer
        If Integer.TryParse(txtField.Text.Trim, System.Globalization.NumberStyles.None, System.Globalization.CultureInfo.InvariantCulture, intValue) Then Return True

        MessageBox.Show(frmForm, """" & txtField.Text & """ is not a valid number. Please enter a whole number.", frmForm.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        txtField.Focus()
        txtField.SelectAll()
        Return False
    End Function

#End Region

#Region "Session"
    ''' <summary>
    ''' True when a user can answer the program's dialogs. Environment.UserInteractive is always
    ''' False under Mono; there a session with a display (DISPLAY set) counts as interactive.
    ''' </summary>
    Public Function UserInteractive() As Boolean
        If Environment.UserInteractive Then Return True
        Return Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY"))
    End Function
#End Region

End Module
