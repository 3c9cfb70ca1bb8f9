' Tracks, for each user callsign, which of our stations it accessed and when, as
' 'station,time|station,time' in a synchronized SortedList. The list is saved to UserStations.txt
' as one 'CALLSIGN:list' line per callsign. NoteUserAccess adds a station or refreshes its time,
' and ReadUserStations and WriteUserStations load and save the file. An hourly one-shot timer
' drops entries older than intUserStationExpirationHours and saves when anything was removed. File
' access and the expiry pass run under objUserStationsLock.
Option Compare Text
Imports System.Text
Imports System.Threading
Imports System.Timers

Public Class UserStations
    Private lstUserStations As SortedList = SortedList.Synchronized(New SortedList)
    Private WithEvents tmrUserStations As System.Timers.Timer
    Private intUserStationsTimerPeriod As Integer = 60

    Public Sub New()
        ' Start this late so we don't lock up the global lock
        tmrUserStations = New System.Timers.Timer
        ' A one-shot timer that the handler restarts after each pass, so a slow pass never
        ' overlaps the next.
        tmrUserStations.AutoReset = False
        tmrUserStations.Interval = intUserStationsTimerPeriod * 60 * 1000   ' 60 minutes
        tmrUserStations.Start()
    End Sub

    Private Sub UserStationsTimerEvent(s As Object, e As ElapsedEventArgs) Handles tmrUserStations.Elapsed
        tmrUserStations.Stop()

        SyncLock objUserStationsLock
            If ExpireUserEntries() Then WriteUserStations()
        End SyncLock

        ' Restart the timer since we're done.
        tmrUserStations.Start()
    End Sub

    Public Sub Close()
        tmrUserStations.Stop()
    End Sub

    Public Sub ReadUserStations()
        Dim strFileName As String = strDataDirectory & "UserStations.txt"

        SyncLock objUserStationsLock
            lstUserStations.Clear()
            If IO.File.Exists(strFileName) Then
                ' Read the file.
                Try
                    Dim strLines As String = ReadFileText(strFileName)
                    Dim srReader As New IO.StringReader(strLines)
                    Dim strLine As String

                    Do
                        strLine = srReader.ReadLine
                        If strLine Is Nothing Then Exit Do
                        ' Parse the line
                        Dim aryParts() As String = strLine.Split(":"c)
                        ' Reading stops at the first line without a ':', such as a blank line, and
                        ' later lines are not loaded.
                        If aryParts Is Nothing OrElse aryParts.Length < 2 Then Exit Do
                        ' Add throws on a repeated callsign, which ends the read in the Catch and
                        ' keeps the entries read so far.
                        lstUserStations.Add(aryParts(0).Trim.ToUpper, aryParts(1).Trim)
                    Loop

                Catch ex As Exception
                    Call Exception("[GetUserStations] " & Err.Description, False)
                End Try
            End If
        End SyncLock
    End Sub

    Public Sub WriteUserStations()
        Dim strFileName As String = strDataDirectory & "UserStations.txt"

        SyncLock objUserStationsLock
            Dim sb As New StringBuilder
            For Each strCallsign As String In lstUserStations.Keys
                sb.AppendLine(strCallsign & ":" & lstUserStations(strCallsign))
            Next
            WriteFileText(strFileName, sb.ToString)
        End SyncLock
    End Sub

    Public Sub NoteUserAccess(strCallsign As String, strOurStation As String, Optional strDateTime As String = "")
        Dim strStationList As String
        If lstUserStations.Contains(strCallsign) Then
            strStationList = lstUserStations(strCallsign)
        Else
            strStationList = ""
        End If

        ' Writes through the synchronized wrapper; the key is stored as passed, while
        ' ReadUserStations uppercases the keys it loads.
        lstUserStations(strCallsign) = AddAccess(strOurStation, strStationList, strDateTime)
    End Sub

    ''' <summary>
    ''' Rebuilds the list, replacing a matching station's time or appending the station at the end.
    ''' With 'A,T1|B,T2' and time T3, station B gives 'A,T1|B,T3' and station C gives
    ''' 'A,T1|B,T2|C,T3'.
    ''' </summary>
    Private Function AddAccess(strOurStation As String, strStationList As String, strDateTime As String) As String
        Dim strTime As String = strDateTime
        If strTime = "" Then strTime = FormatNetTime()

        Dim sb As New System.Text.StringBuilder
        Dim strAry() As String
        Dim blnAdded As Boolean = False

        For Each strItem As String In strStationList.Split("|"c)
            ' Skips the empty item that Split returns for an empty list.
            If strItem.Length < 2 Then Continue For
            strAry = strItem.Split(","c)
            ' Option Compare Text makes this station match case-insensitive.
            If strAry(0) = strOurStation Then
                strAry(1) = strTime
                blnAdded = True
            End If

            If sb.Length > 0 Then
                sb.Append("|" & strAry(0) & "," & strAry(1))
            Else
                sb.Append(strAry(0) & "," & strAry(1))
            End If
        Next

        If Not blnAdded Then
            If sb.Length > 0 Then
                sb.Append("|" & strOurStation & "," & strTime)
            Else
                sb.Append(strOurStation & "," & strTime)
            End If
        End If

        Return sb.ToString
    End Function

    Public Function ExpireUserEntries() As Boolean
        ExpireUserEntries = False

        Dim sl As New SortedList
        Dim strMinTime As String

        ' Times are fixed-width digit strings, so comparing them as strings orders them like the
        ' times. With 24 expiration hours, anything stamped before this moment yesterday is
        ' dropped.
        strMinTime = Format(Date.UtcNow.AddHours(-intUserStationExpirationHours), "yyyyMMddHHmmss")

        Try
            ' Split the values
            Dim strCallsign As String
            Dim strStationList As String
            Dim strNewList As String

            ' Kept entries go into a new list, so lstUserStations is not changed while its keys
            ' are enumerated.
            For Each strCallsign In lstUserStations.Keys
                strStationList = lstUserStations(strCallsign)
                ' Split and put back together the station list
                strNewList = ExpireStationList(strStationList, strMinTime)
                If strNewList <> "" Then
                    sl(strCallsign) = strNewList
                    ' A True result tells the timer handler to rewrite the file.
                    If strStationList <> strNewList Then ExpireUserEntries = True
                Else
                    ExpireUserEntries = True
                End If
            Next

        Catch ex As Exception
            Dim strTest As String = ex.Message
            ' Keep the real list when the pass did not finish.
            Return False
        End Try

        ' Replace the real list with the shortened list.
        lstUserStations = SortedList.Synchronized(sl)
    End Function

    Private Function ExpireStationList(strStationList As String, strMinTime As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim aryTimestamp() As String

        For Each strTimestamp As String In strStationList.Split("|"c)
            aryTimestamp = strTimestamp.Split(","c)
            If aryTimestamp.Length < 2 Then Continue For

            ' Keeps pairs stamped at or after the cutoff; an empty result makes the caller drop
            ' the callsign.
            If aryTimestamp(1) >= strMinTime Then
                ' We do want to keep this one
                If sb.Length > 0 Then
                    sb.Append("|" & aryTimestamp(0) & "," & aryTimestamp(1))
                Else
                    sb.Append(aryTimestamp(0) & "," & aryTimestamp(1))
                End If
            End If
        Next

        Return sb.ToString
    End Function
End Class
