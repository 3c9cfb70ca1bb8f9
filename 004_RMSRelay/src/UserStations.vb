Option Compare Text
Imports System.Text
Imports System.IO
''' <summary>
''' Keeps, per user callsign, a string of station,time pairs separated by bars, records new accesses
''' into it, and saves it as one callsign:list line per user. ReadUserStations loads the file into
''' the shared sorted list, and NoteUserAccess merges in an access through AddAccess. An hourly
''' timer calls ExpireUserEntries, which drops pairs older than the expiration hours through
''' ExpireStationList, and the file is rewritten only when something changed. File work and expiry
''' run under objUserStationsLock, but NoteUserAccess takes no lock itself, and Close stops the
''' timer.
''' </summary>
Public Class UserStations

	' This class tracks Winlink user access to our Packet and Telnet servers and stations. For each callsign we
	' save a list of which of our packet and telnet servers accessed, along with latest time accessed.

	Private lstUserStations As SortedList = SortedList.Synchronized(New SortedList)
	Private WithEvents tmrUserStations As System.Timers.Timer
	''' <summary>
	''' Period in minutes; the constructor turns 60 into 60 * 60 * 1000 = 3,600,000 ms, so expiry
	''' runs once an hour.
	''' </summary>
	Private intUserStationsTimerPeriod As Integer = 60

	Public Sub New()

		tmrUserStations = New System.Timers.Timer
		' AutoReset is off so Elapsed fires once per start; the handler restarts the timer itself
		' when it finishes, so two expiry passes never run at the same time.
		tmrUserStations.AutoReset = False
		tmrUserStations.Interval = intUserStationsTimerPeriod * 60 * 1000
		tmrUserStations.Start()

	End Sub


	Private Sub UserStationsTimerEvent(s As Object, e As System.Timers.ElapsedEventArgs) Handles tmrUserStations.Elapsed
		'------------------------------------------------------------------
		' Expire too old entries in the list

		Try
			tmrUserStations.Stop()
		Catch ex As Exception
		End Try

		SyncLock Globals.objUserStationsLock
			' ExpireUserEntries replaces the list when its pass finishes, even if it returns False; the file is
			' rewritten only when at least one pair or callsign was dropped.
			If ExpireUserEntries() Then
				' must write file
				WriteUserStations()
			End If
		End SyncLock

		' Started again only after the lock is released, so the next hour counts from the end of
		' this pass.
		tmrUserStations.Start()

	End Sub

	Public Sub Close()

		Try
			tmrUserStations.Stop()
			tmrUserStations.Dispose()
		Catch ex As Exception
		End Try
	End Sub

	Public Sub ReadUserStations()
		'------------------------------------------------------------------
		' The user stations file contains a list of each un-expired
		' Winlink user callsign that has accessed one of our Telnet or Packet servers.
		' For each callsign there is a list of access pairs consisting of one
		' of our stations accessed and the latest time it was accessed.

		Dim strTemp As String
		Dim strBuf As String
		Dim sr As System.IO.StringReader
		Dim strRecords() As String
		Dim strEntry() As String
		Dim strFileName As String

		strFileName = strDataDirectory & "UserStations.txt"

		SyncLock objUserStationsLock
			' The list is cleared first, so a missing file leaves it empty rather than holding
			' entries from before.
			lstUserStations.Clear()

			If File.Exists(strFileName) Then
				'Use ReadFileText to avoid sharing violations reading the user stations file
				Try
					strTemp = ReadFileText(strFileName)
					sr = New StringReader(strTemp)

					Do
						strBuf = sr.ReadLine()		' this is each station line
						If strBuf Is Nothing Then
							Exit Do			' end of input file
						End If

						' Each line looks like CALL:station,time|station,time; only the first two
						' colon-separated fields are used, and a line with no colon is skipped.
						strRecords = strBuf.Split(New [Char]() {":"c})		' parse the userstation:list string

						If strRecords Is Nothing Then
							Continue Do
						End If

						If strRecords.Length < 2 Then
							Continue Do
						End If

						' Keys are trimmed and uppercased here. Add throws on a duplicate
						' callsign, which leaves the loop through the Catch, so later lines are
						' not read.
						lstUserStations.Add(strRecords(0).Trim().ToUpper(), strRecords(1).Trim())

					Loop

				Catch ex As Exception
					Exception("[GetUserStations] " & ex.Message, False)
				End Try

			End If
		End SyncLock


	End Sub

	Public Sub WriteUserStations()
		'------------------------------------------------------------------
		' Write the file of user access two types of stations,
		' We record the time the user was last connected to
		' 1. Any of our mail relay telnet servers
		' 2. Any of our mail relay packet servers or our consolidated station

		Dim strFileName As String
		Dim strEntry As String

		strFileName = strDataDirectory & "UserStations.txt"

		SyncLock objUserStationsLock
			' Make file entries
			Dim sb As New StringBuilder

			For Each strEntry In lstUserStations.Keys
				' Writes the same callsign:list format that ReadUserStations parses, one line per
				' key in sorted key order.
				sb.AppendLine(strEntry & ":" & CStr(lstUserStations(strEntry)))
			Next

			WriteFileText(strFileName, sb.ToString)
		End SyncLock
	End Sub

	Public Sub NoteUserAccess(strCallsign As String, strOurStation As String, Optional strDateTime As String = "")
		'------------------------------------------------------------------
		' Add this entry to our user station list

		Dim strStationList As String
		Dim strTime As String

		' The callsign is used as given, with no trimming or uppercasing as ReadUserStations does.
		If lstUserStations.Contains(strCallsign) Then
			strStationList = CStr(lstUserStations(strCallsign))
		Else
			strStationList = ""
		End If

		strTime = strDateTime

		' An empty strDateTime is passed on, so AddAccess stamps the pair with FormatNetTime.
		lstUserStations(strCallsign) = AddAccess(strOurStation, strStationList, strTime)

	End Sub

	Private Function AddAccess(ByVal strOurStation As String, ByVal strStationList As String, ByVal strDateTime As String) As String
		'------------------------------------------------------------------
		' Update the station list for access to this station
		' Since the same Winlink user may access the same station through
		' same gateway telnet and different gateway packet, we
		' retain the latest time of access.

		Dim strStations() As String
		Dim strStation() As String
		Dim s1 As String
		Dim strTime As String
		Dim sb As New StringBuilder
		Dim blnFound As Boolean = False

		strTime = strDateTime
		If strTime = "" Then strTime = FormatNetTime()

		' Start user station list
		strStations = strStationList.Split(New [Char]() {"|"c})

		' Rebuilds the list pair by pair, dropping fragments shorter than two characters or
		' without a comma, so an empty starting list yields no pairs. For example, updating S2 in
		' S1,t1|S2,t2 gives S1,t1|S2,tNew, while S3 gives S1,t1|S2,t2|S3,tNew.
		For Each s1 In strStations
			If s1.Length < 2 Then
				Continue For
			End If
			strStation = s1.Split(New [Char]() {","c})
			If strStation.Length < 2 Then
				Continue For
			End If
			' Under Option Compare Text this match ignores case, and every matching pair gets the
			' new time.
			If strStation(0) = strOurStation Then
				strStation(1) = strTime
				blnFound = True
			End If
			If sb.Length > 0 Then
				sb.Append("|" & strStation(0) & "," & strStation(1))
			Else
				sb.Append(strStation(0) & "," & strStation(1))
			End If
		Next

		If Not blnFound Then
			If sb.Length > 0 Then
				sb.Append("|" & strOurStation & "," & strTime)
			Else
				sb.Append(strOurStation & "," & strTime)
			End If
		End If

		Return sb.ToString

	End Function

	Public Function ExpireUserEntries() As Boolean
		'------------------------------------------------------------------
		' Build a sorted list of users that have had access to our stations
		' within the last intUserStationExpirationHours
		' First build a list of un-expired stations for each user.
		' Return True if anything is expired

		Dim blnExpiredEntries As Boolean = False
		Dim lstNewUserStations As SortedList = SortedList.Synchronized(New SortedList)
		' Cut-off is now minus intUserStationExpirationHours in UTC as a 14-digit yyyyMMddHHmmss
		' string, which ExpireStationList compares as text.
		Dim strMinTime As String = Format(DateTime.UtcNow.AddHours(-intUserStationExpirationHours), "yyyyMMddHHmmss")
		Dim strBaseCallsign As String
		Dim strOldStationList As String
		Dim strNewStationList As String

		Try

			' Builds a fresh list instead of removing entries from lstUserStations while its keys
			' are being enumerated.
			For Each strBaseCallsign In lstUserStations.Keys
				strOldStationList = CStr(lstUserStations(strBaseCallsign))
				strNewStationList = ExpireStationList(strOldStationList, strMinTime)
				' A callsign whose pairs have all expired is left out of the new list, and that
				' counts as a change.
				If strNewStationList <> "" Then
					lstNewUserStations(strBaseCallsign) = strNewStationList
					If strOldStationList <> strNewStationList Then
						blnExpiredEntries = True
					End If
				Else
					blnExpiredEntries = True
				End If
			Next

		Catch ex As Exception
			Exception("[ExpireUserEntries] " & ex.Message, False)
			' Keep the real list when the pass did not finish.
			Return False
		End Try

		lstUserStations = lstNewUserStations

		Return blnExpiredEntries

	End Function

	Private Function ExpireStationList(ByVal strStationList As String, ByVal strMinTime As String) As String
		'------------------------------------------------------------------
		' Return an expired updated station list
		' If the whole thing is expired, return ""

		Dim strStations() As String
		Dim strStation() As String
		Dim s As String
		Dim sb As New StringBuilder

		strStations = strStationList.Split(New [Char]() {"|"c})

		For Each s In strStations
			strStation = s.Split(New [Char]() {","c})
			If strStation.Length < 2 Then
				Continue For
			End If
			Dim strTempTime As String

			strTempTime = strStation(1)
			' For timestamps of the same fixed-width digit form, text order matches time order; a
			' pair stamped exactly at the cut-off is kept.
			If strTempTime >= strMinTime Then
				If sb.Length > 0 Then
					sb.Append("|" & strStation(0) & "," & strStation(1))
				Else
					sb.Append(strStation(0) & "," & strStation(1))
				End If
			End If
		Next

		Return sb.ToString

	End Function

End Class
