' Edits one callsign entry in a modal dialog. The caller hands over an entry and a new-or-existing
' flag through SetCallsign before showing the form, and Load copies the entry's callsign and 0/1
' flags into the controls. Save writes the trimmed values back into the held entry, validates, and
' closes with OK so the caller can read the entry back through GetCallsignObject.
Option Compare Text
Option Explicit On

Public Class DialogAddCallsign

    Private objCallsign As WinlinkInterop.Enumerations.CallsignEntry
    Private blnNewCallsign As Boolean

    ''' <summary>
    ''' Must be called before the form loads, because the Load handler reads objCallsign's fields.
    ''' </summary>
    Public Sub SetCallsign(ByVal objCallsignArg As WinlinkInterop.Enumerations.CallsignEntry, ByVal blnNewCallsignArg As Boolean)
        objCallsign = objCallsignArg
        blnNewCallsign = blnNewCallsignArg
    End Sub

    Public Function GetCallsignObject() As WinlinkInterop.Enumerations.CallsignEntry

        GetCallsignObject = objCallsign

    End Function

    Private Sub DialogAddCallsign_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        txtCallsign.Text = objCallsign.strCallsign
        ' Any stored value other than 1 leaves the box unchecked.
        chkGatewayAccess.Checked = (objCallsign.intGatewayAccess = 1)
        chkSecurelogin.Checked = (objCallsign.intSecureLogin = 1)
        txtCallsign.Focus()

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        ' Fields are written into the entry before validation, so a rejected save still leaves
        ' partial edits in it.
        objCallsign.strCallsign = txtCallsign.Text.Trim.ToUpper
        If objCallsign.strCallsign = "" Then
            MsgBox("The callsign is missing.")
            Exit Sub
        End If

        ' The password box is not filled on load, so this is blank unless the user typed one.
        objCallsign.strPassword = txtPassword.Text.Trim

        If chkGatewayAccess.Checked Then
            objCallsign.intGatewayAccess = 1
        Else
            objCallsign.intGatewayAccess = 0
        End If

        If chkSecurelogin.Checked Then
            objCallsign.intSecureLogin = 1
        Else
            objCallsign.intSecureLogin = 0
        End If

        ' Only new callsigns with secure login need a password; an existing entry may be saved
        ' with it blank.
        If blnNewCallsign And (objCallsign.intSecureLogin = 1) And (objCallsign.strPassword = "") Then
            MsgBox("A password must be entered if secure login is checked.")
            Exit Sub
        End If


        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
