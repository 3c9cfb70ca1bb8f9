' Handles two application-level events. An unhandled exception is appended to a daily log file,
' reported in a shortened stack-trace form, and sets the restart flag. A network availability
' change is passed to the main object only when it differs from the stored internet state. Each
' handler ends in an empty Catch, so any failure inside it is ignored.
Namespace My

    Partial Class MyApplication
        Private Sub MyUnhandledException(s As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            Try
                Dim strError As String

                strError = Globals.TimestampEx(False) & " [" & Globals.strProductVersion & "] " & s.ToString & ": " & vbCrLf
                strError &= e.Exception.Message & vbCrLf
                strError &= e.Exception.StackTrace & vbCrLf
                strError &= e.Exception.TargetSite.ToString & vbCrLf & vbCrLf

                ' The file name uses the UTC date, giving one file per UTC day, and the True
                ' argument appends to it.
                My.Computer.FileSystem.WriteAllText(strExceptionsDirectory & "Unhandled Exceptions " & Format(Date.UtcNow, "yyyyMMdd") & ".log", strError, True)
                CheckObjReferences("Unhandled exception")
                ReportUnhandledException(s, e)
                Globals.blnRestart = True
            Catch
            End Try
        End Sub

        Private Sub ReportUnhandledException(s As Object, e As ApplicationServices.UnhandledExceptionEventArgs)
            Try
                ' Frame separators become "|" and "   at " becomes " ", so "   at A.B(Int32 x)"
                ' plus a line break plus "   at C.D()" ends as "A.B| C.D" after the loop and Trim.
                Dim strMsg = e.Exception.StackTrace.Replace(vbCrLf, "|").Replace("   at ", " ")
                Dim intPos As Integer
                ' Removes up to 100 parenthesised parameter lists, stopping early when no complete
                ' pair remains.
                For i = 1 To 100
                    intPos = strMsg.IndexOf("(")
                    If intPos < 0 Then Exit For
                    Dim intPos2 = strMsg.IndexOf(")", intPos)
                    If intPos2 < 0 Then Exit For
                    strMsg = strMsg.Substring(0, intPos) & strMsg.Substring(intPos2 + 1)
                Next
                strMsg = strMsg.Replace("  ", " ").Trim
                intPos = strMsg.IndexOf("RMS_Relay.")
                ' A match at index 0 leaves nothing before it to drop, hence the greater-than
                ' test.
                If intPos > 0 Then strMsg = strMsg.Substring(intPos)
                strMsg = strMsg.Replace("RMS_Relay.", "RR.").Replace("System.Windows.Forms.", "SWF.")
                If strMsg.Length > 200 Then strMsg = strMsg.Substring(0, 200)
                Globals.ReportException("UnhandledException", e.Exception.Message, strMsg, "")
                Threading.Thread.Sleep(1000)
            Catch
            End Try
        End Sub

        Private Sub MyNetworkAvailabilityChanged(s As Object, e As Devices.NetworkAvailableEventArgs) Handles Me.NetworkAvailabilityChanged
            Try
                ' Forwards only real changes, compared against the stored internet state.
                If e.IsNetworkAvailable <> Globals.blnInternetAvailable Then
                    If Globals.objMain IsNot Nothing Then
                        Globals.objMain.EventInternetState(e.IsNetworkAvailable)
                    End If
                End If
            Catch
            End Try
        End Sub
    End Class


End Namespace
