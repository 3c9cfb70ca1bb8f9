' Fills a text box, when the form loads, with one line for each MPS entry returned by
' objRouting.RMSAccessibility for the base callsign and service codes, saying whether it can be
' reached by radio-only forwarding. Reachable entries show the hop count and a transit time
' formatted by FormatDelay; unreachable ones list the reasons flagged on the entry.
Imports System.Text

Public Class RMSAccessibility

    Private Sub RMSAccessibility_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The wait cursor covers the routing calculation below; it is restored only at the end of
        ' this handler, so an exception from the routing call leaves it set.
        Me.Cursor = Cursors.WaitCursor

        txtRMSlist.Clear()
        Dim strList As New StringBuilder

        'Get a list of all MPS and their accessibility by radio-only forwarding
        Dim dicMPS = objRouting.RMSAccessibility(strBaseCallsign, strServiceCodes)

        For Each kvp In dicMPS
            Dim dicMPSentry = kvp.Value

            strList.Append(dicMPSentry.strDestination & " ")

            If dicMPSentry.blnAccessible Then
                strList.Append("Accessible.  RMS forwarding hops = " & dicMPSentry.intNumHops.ToString &
                               ",  Transit time = " & FormatDelay(dicMPSentry.dblDelayMinutes))
            Else
                ' More than one reason can be written, joined by commas, and blnWrote records
                ' whether any reason has been appended yet so the separator is only placed between
                ' reasons.
                strList.Append("Not Accessible -- ")
                Dim blnWrote As Boolean = False
                If dicMPSentry.blnHaveChannels = False Then
                    strList.Append("No channels with the right service code")
                    blnWrote = True
                End If
                ' The hybrid-station reason is only reported when the relay is running, so a
                ' stopped relay never also shows the hybrid message.
                If dicMPSentry.blnRMSRelayRunning = False Then
                    If blnWrote Then strList.Append(", ")
                    strList.Append("RMS Relay is not running")
                    blnWrote = True
                ElseIf dicMPSentry.blnIsHybridStation = False Then
                    If blnWrote Then strList.Append(", ")
                    strList.Append("RMS Relay is not configured to be a hybrid station")
                    blnWrote = True
                End If

                ' Only when none of the flagged conditions apply is the failure put down to the
                ' propagation search.
                If blnWrote = False Then
                    strList.Append("No propagation path could be found.  See the Matrix log file for information.")
                End If

            End If
            strList.AppendLine()

        Next

        txtRMSlist.Text = strList.ToString

        ' Putting the caret at the start, with nothing selected, leaves the list shown from its
        ' first line.
        txtRMSlist.Select(0, 0)

        Me.Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Converts a delay in minutes to "d:hh:mm", or "hh:mm" when under a day. Example: 1505.4
    ''' rounds to 1505; 1505 Mod 60 = 5, 1505 \ 60 = 25 hours, 25 Mod 24 = 1, 25 \ 24 = 1 day,
    ''' giving "1:01:05". 45 minutes gives "00:45".
    ''' </summary>
    Private Function FormatDelay(dblDelayMinutes As Double) As String

        'Formats a time delta in minutes as days, hours and minutes.

        Dim intDelayMinutes = Convert.ToInt32(dblDelayMinutes)

        Dim intMinutes = intDelayMinutes Mod 60
        Dim intHours = intDelayMinutes \ 60

        Dim intRemHours = intHours Mod 24
        Dim intDays = intHours \ 24

        If intDays > 0 Then
            Return intDays.ToString & ":" & intRemHours.ToString("D2") & ":" & intMinutes.ToString("D2")
        Else
            Return intRemHours.ToString("D2") & ":" & intMinutes.ToString("D2")
        End If


    End Function
End Class
