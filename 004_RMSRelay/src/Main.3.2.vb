' Main form event handlers for window sizing, the menu commands and the poll timer. Resizing keeps
' the form out of the maximized state and stretches the connected-calls list to fill the client
' area. The log menus open a multi-select file dialog on the exceptions or logs directory and hand
' each chosen file to the program Windows associates with it. Properties reopens site settings
' until CheckAuthorization accepts them, skipping the check in PostOffice mode. EnableTimer and
' DisableTimer are public so callers outside the form can start and stop tmrPoll.
Option Explicit On

Imports System.Data.SqlTypes
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports nsoftware.IPWorks
Imports WinlinkInterop.HybridTcpTransport
Imports System.Windows.Forms

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    Private Sub Main_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' A maximized window is put straight back to Normal, so the form never stays maximized.
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
        End If
        ' The list takes all client height except the count label's, e.g. a 400-pixel client area
        ' and a 20-pixel label give a 380-pixel list.
        lstConnectedCalls.Height = Me.ClientSize.Height - lblCount.Height
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click
        Dim dlgAbout As About
        dlgAbout = New About
        dlgAbout.ShowDialog()
    End Sub

    Private Sub mnuExceptionLogs_Click(sender As Object, e As EventArgs) Handles mnuExceptionLogs.Click
        Dim dlgOpen As OpenFileDialog

        Try
            dlgOpen = New OpenFileDialog
            dlgOpen.Title = "Select a Log File to View..."
            dlgOpen.InitialDirectory = strExceptionsDirectory
            dlgOpen.Filter = "Log File(*.log)|*.log"
            dlgOpen.RestoreDirectory = True
            dlgOpen.Multiselect = True
            If dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' A failure on any file shows its message and stops, so the files after it are not
                ' opened.
                Try
                    ' Opens each selected file with the program Windows has registered for .log files.
                    For Each strFile As String In dlgOpen.FileNames
                        Diagnostics.Process.Start(strFile)
                    Next
                Catch

                    MsgBox(Err.Description, MsgBoxStyle.Information)
                    Exit Sub
                End Try
            End If


        Catch
            MsgBox("[Main.mnuExceptionLogs_Click] " & Err.Description)
        End Try
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        ' The flag is set before Close, so it is already True while the form's closing events run.
        blnMainClosing = True
        Me.Close()
    End Sub

    Private Sub mnuHelpContents_Click(sender As Object, e As EventArgs) Handles mnuHelpContents.Click
        Try
            ' The file name is appended with no separator, so strExecutionDirectory must already
            ' end in one.
            Help.ShowHelp(Me, strExecutionDirectory & "RMS Relay.chm", HelpNavigator.TableOfContents)
        Catch
            MsgBox("[Main.mnuHelpContents_Click] " & Err.Description)
        End Try
    End Sub

    Private Sub mnuHelpIndex_Click(sender As Object, e As EventArgs) Handles mnuHelpIndex.Click
        Try
            Help.ShowHelp(Me, strExecutionDirectory & "RMS Relay.chm", HelpNavigator.Index)
        Catch
            MsgBox("[Main.mnuHelpContents_Click] " & Err.Description)
        End Try
    End Sub

    Private Sub mnuLinkTest_Click(sender As Object, e As EventArgs) Handles mnuLinkTest.Click
        Try
            ' Launches a separate executable from the program's own directory, with no wait for it
            ' to finish.
            Process.Start(strExecutionDirectory & "RMS Link Test.exe")
        Catch
            MsgBox("Error running RMS Link Test: " & Err.Description)
        End Try
    End Sub

    Private Sub mnuProperties_Click(sender As Object, e As EventArgs) Handles mnuProperties.Click
        Dim intResponse As Integer

        ' The first dialog runs in every mode; only non-PostOffice modes go on to the
        ' authorization loop.
        SiteProperties.ShowDialog()
        If enmOperatingMode <> OperatingMode.PostOffice Then
            Do
                ' The result decides the next step: -1 or -2 ends the process at once with End, 0
                ' reopens the properties dialog and checks again, 1 leaves the loop. Any other
                ' value calls the check again without showing the dialog.
                intResponse = CheckAuthorization()
                If intResponse = -1 Or intResponse = -2 Then
                    End
                ElseIf intResponse = 0 Then
                    SiteProperties.ShowDialog()
                    ' The title is rebuilt from strSiteCallsign after each reopening, so a changed
                    ' callsign shows at once.
                    Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
                ElseIf intResponse = 1 Then
                    Exit Do
                End If
            Loop
            Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
        End If
        Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
    End Sub

    Private Sub mnuSessionLogs_Click(sender As Object, e As EventArgs) Handles mnuSessionLogs.Click
        Dim dlgOpen As OpenFileDialog

        Try
            dlgOpen = New OpenFileDialog
            dlgOpen.Title = "Select a Log File to View..."
            dlgOpen.InitialDirectory = strLogsDirectory
            ' The pattern after the bar shows only files whose names begin with "User Sessions"
            ' and end in .log.
            dlgOpen.Filter = "Log File(*.log)|User Sessions*.log"
            dlgOpen.RestoreDirectory = True
            dlgOpen.Multiselect = True
            If dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
                Try
                    For Each strFile As String In dlgOpen.FileNames
                        Diagnostics.Process.Start(strFile)
                    Next
                Catch

                    MsgBox(Err.Description, MsgBoxStyle.Information)
                    Exit Sub
                End Try
            End If


        Catch
            MsgBox("[Main.mnuView_Click] " & Err.Description)
        End Try
    End Sub

    Private Sub mnuRoutingLogs_Click(sender As Object, e As EventArgs) Handles mnuRoutingLogs.Click
        Dim dlgOpen As OpenFileDialog

        Try
            dlgOpen = New OpenFileDialog
            dlgOpen.Title = "Select a Log File to View..."
            dlgOpen.InitialDirectory = strLogsDirectory
            ' Shows only log files whose names begin with "Routing", from the same directory as
            ' the session logs.
            dlgOpen.Filter = "Log File(*.log)|Routing*.log"
            dlgOpen.RestoreDirectory = True
            dlgOpen.Multiselect = True
            If dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
                Try
                    For Each strFile As String In dlgOpen.FileNames
                        Diagnostics.Process.Start(strFile)
                    Next
                Catch

                    MsgBox(Err.Description, MsgBoxStyle.Information)
                    Exit Sub
                End Try
            End If


        Catch
            MsgBox("[Main.mnuView_Click] " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Bound to the mnuMessageSettings menu item; opens HFSetup modally.
    ''' </summary>
    Private Sub mnuSetup_Click(sender As Object, e As EventArgs) Handles mnuMessageSettings.Click
        Dim dlgHF As HFSetup

        dlgHF = New HFSetup
        dlgHF.ShowDialog()
    End Sub

    Public Sub EnableTimer()
        ' Resumes the polling driven by tmrPoll's Tick events.
        tmrPoll.Start()
    End Sub

    Public Sub DisableTimer()
        ' Stops tmrPoll so no further Tick events fire until EnableTimer is called.
        tmrPoll.Stop()
    End Sub


End Class
