''' <summary>
''' Watches for a newer published version of the program. A one-minute timer runs the check when its
''' time has come: the published version is asked of the web service through objWL2KInterop, and
''' when it is newer than this program the fact is logged and kept in strNewAUVersion and
''' strAutoupdateStatus. Nothing is downloaded or replaced; the operator installs updates.
''' </summary>
Public Class Autoupdate

#Region "Declarations"

    ''' <summary>
    ''' Minutes from one check to the next, and from start-up to the first check.
    ''' </summary>
    Private Const intCheckIntervalMinutes As Integer = 24 * 60
    Private Const intFirstCheckMinutes As Integer = 30
    Private WithEvents tmrCheck As Timers.Timer
    Private dttNextCheck As Date
    Private intChecking As Integer = 0

#End Region

    ''' <summary>
    ''' The first check comes intFirstCheckMinutes after start-up, or intAutoupdateDelay hours later
    ''' when a restart loop has deferred updates.
    ''' </summary>
    Public Sub New()
        If intAutoupdateDelay > 0 Then
            dttNextCheck = Date.UtcNow.AddHours(intAutoupdateDelay)
        Else
            dttNextCheck = Date.UtcNow.AddMinutes(intFirstCheckMinutes)
        End If
        tmrCheck = New Timers.Timer(60000)
        tmrCheck.AutoReset = True
        tmrCheck.Start()
    End Sub

    ''' <summary>
    ''' Moves the next check to intMinutes from now; later checks follow at the usual interval.
    ''' </summary>
    Public Sub SetAutoudateCheckInterval(intMinutes As Integer)
        dttNextCheck = Date.UtcNow.AddMinutes(intMinutes)
    End Sub

    Public Sub Close()
        Try
            If tmrCheck IsNot Nothing Then
                tmrCheck.Stop()
                tmrCheck.Dispose()
            End If
        Catch
        End Try
        tmrCheck = Nothing
    End Sub

    ''' <summary>
    ''' Runs on a pool thread; the Interlocked flag keeps a slow check from overlapping the next
    ''' tick.
    ''' </summary>
    Private Sub tmrCheck_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles tmrCheck.Elapsed
        If Date.UtcNow < dttNextCheck Then Exit Sub
        If Threading.Interlocked.Exchange(intChecking, 1) = 1 Then Exit Sub
        Try
            dttNextCheck = Date.UtcNow.AddMinutes(intCheckIntervalMinutes)
            CheckPublishedVersion()
        Catch ex As Exception
            Exception("[Autoupdate] " & ex.Message, False)
        Finally
            Threading.Interlocked.Exchange(intChecking, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Skipped while updates are inhibited or the Internet is down. blnAutoupdateTest asks for test
    ''' (beta) releases as well.
    ''' </summary>
    Private Sub CheckPublishedVersion()
        Dim strPublished As String
        Dim objPublished As Version = Nothing
        Dim objCurrent As Version = Nothing

        If blnInhibitAutoupdate Or objWL2KInterop Is Nothing Then Exit Sub
        If Not InternetAvailable(15) Then Exit Sub

        strPublished = objWL2KInterop.GetProgramVersion(Application.ProductName, blnAutoupdateTest)
        If strPublished Is Nothing OrElse Not Version.TryParse(strPublished.Trim, objPublished) Then
            strAutoupdateStatus = "Unable to read the published version"
            Exit Sub
        End If
        If Not Version.TryParse(Application.ProductVersion, objCurrent) Then Exit Sub

        If objPublished > objCurrent Then
            strAutoupdateStatus = "Version " & objPublished.ToString & " is available"
            If strNewAUVersion <> objPublished.ToString Then
                strNewAUVersion = objPublished.ToString
                RoutingLog("A newer version of " & Application.ProductName & " is available: " & strNewAUVersion &
                           " (running " & Application.ProductVersion & ")", True)
            End If
        Else
            strAutoupdateStatus = "Up to date"
        End If
    End Sub

End Class
