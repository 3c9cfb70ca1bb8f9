' Lets the operator list, add, edit, remove and find callsigns kept in the local database, and
' mirrors adds and removes to the Winlink system when blnInternetAvailable is True.
' DisplayCallsigns reloads dicCallsigns from the database and refills the list box. The add and
' remove handlers call it after a successful database change, and the add handler checks
' dicCallsigns for duplicates. Edit, remove and find all work from the list box. A Winlink error
' is only reported and never stops the local database change.
Option Compare Text
Imports WinlinkInterop.Enumerations
Public Class DialogManageCallsigns
    ''' <summary>
    ''' Snapshot of the database from the last DisplayCallsigns call. It is used for the duplicate
    ''' check, so it is only as current as that call.
    ''' </summary>
    Private dicCallsigns As Dictionary(Of String, CallsignEntry)

    Private Sub DialogManageCallsigns_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DisplayCallsigns()
    End Sub

    ''' <summary>
    ''' The list shows only the keys, in the dictionary's enumeration order. Clearing first keeps
    ''' repeated calls from duplicating entries.
    ''' </summary>
    Private Sub DisplayCallsigns()
        Dim CallEntry As KeyValuePair(Of String, CallsignEntry)
        dicCallsigns = objSQLdatabase.GetAllCallsigns()
        lstboxCallsigns.Items.Clear()
        For Each CallEntry In dicCallsigns
            lstboxCallsigns.Items.Add(CallEntry.Key)
        Next
    End Sub

    Private Sub btnAddCallsign_Click(sender As Object, e As EventArgs) Handles btnAddCallsign.Click
        Dim DialogCall As New DialogAddCallsign
        Dim RetVal As DialogResult
        Dim CallsignInfo As New CallsignEntry
        Dim LocalResult As String

        ' The True flag marks add mode, and the edit handler passes False. The Winlink and
        ' duplicate steps below read from this same CallsignInfo object, not from
        ' GetCallsignObject.
        DialogCall.SetCallsign(CallsignInfo, True)
        RetVal = DialogCall.ShowDialog
        If RetVal = DialogResult.OK Then
            'Add the callsign to the Winlink system
            If blnInternetAvailable = True Then
                'This routine should only be executed if the site has an Internet connection
                With CallsignInfo
                    LocalResult = objWL2KInterop.AccountAdd(.strCallsign, .strPassword)
                    ' An empty string from AccountAdd means success. On failure the callsign is
                    ' still added locally below.
                    If LocalResult <> "" Then
                        MsgBox("Error adding " & .strCallsign & " to the Winlink system: " & LocalResult)
                    End If
                End With
            End If
            If dicCallsigns.ContainsKey(CallsignInfo.strCallsign) Then
                MsgBox("Error adding callsign to local database.  This callsign already exists: " & CallsignInfo.strCallsign)
            Else
                ' The object saved to the database is whatever the dialog returns here, which
                ' replaces the one passed in.
                CallsignInfo = DialogCall.GetCallsignObject
                If objSQLdatabase.AddCallsign(CallsignInfo) = True Then
                    'Successfully updated database
                    DisplayCallsigns()
                    MsgBox("Successfully added " & CallsignInfo.strCallsign)
                Else
                    MsgBox("Error adding callsign to local database")
                End If
            End If
        End If

    End Sub

    Private Sub btnEditCallsign_Click(sender As Object, e As EventArgs) Handles btnEditCallsign.Click
        Dim intPos As Integer
        Dim strCallsign As String
        Dim DialogCall As DialogAddCallsign
        Dim CallsignInfo As CallsignEntry

        intPos = Me.lstboxCallsigns.SelectedIndex
        If intPos < 0 Then Exit Sub

        strCallsign = lstboxCallsigns.Items(intPos).ToString
        If strCallsign = "" Then Exit Sub

        'Retrieve the callsign info
        CallsignInfo = objSQLdatabase.GetCallsignInfo(strCallsign)

        If CallsignInfo Is Nothing Then Exit Sub

        DialogCall = New DialogAddCallsign
        ' The False flag opens the dialog in edit mode for the stored entry.
        DialogCall.SetCallsign(CallsignInfo, False)
        If DialogCall.ShowDialog = DialogResult.OK Then
            CallsignInfo = DialogCall.GetCallsignObject
            ' Updates go through AddCallsign as well. The list is not refreshed here, so a changed
            ' key would not show until the next reload.
            If Not objSQLdatabase.AddCallsign(CallsignInfo) Then
                MsgBox("Error updating callsign")
            End If
        End If


    End Sub

    Private Sub btnRemoveCallsign_Click(sender As Object, e As EventArgs) Handles btnRemoveCallsign.Click
        Dim intPos As Integer
        Dim strCallsign As String
        Dim CallsignEntry As CallsignEntry
        Dim RetVal As MsgBoxResult
        Dim strResult As String
        'Get the callsign
        intPos = Me.lstboxCallsigns.SelectedIndex
        If intPos < 0 Then Exit Sub

        strCallsign = lstboxCallsigns.Items(intPos).ToString
        If strCallsign = "" Then Exit Sub

        'Retrieve the callsign info
        CallsignEntry = objSQLdatabase.GetCallsignInfo(strCallsign)

        If CallsignEntry Is Nothing Then Exit Sub

        RetVal = MsgBox("Remove " & strCallsign & "?", MsgBoxStyle.YesNo)

        If RetVal = vbYes Then
            'Check the internet connection status
            If blnInternetAvailable = True Then
                'Remove the callsign in the Winlink system
                strResult = objWL2KInterop.AccountRemove(strSiteCallsign, strCallsign)
                If strResult <> "" Then
                    MsgBox("Error removing " & strCallsign & " from the Winlink system: " & strResult)
                End If
            End If
            ' This runs even if the Winlink removal failed, so the local and Winlink records can
            ' disagree.
            If objSQLdatabase.RemoveCallsign(strCallsign) = True Then
                'Successfully updated database
                DisplayCallsigns()
            Else
                MsgBox("Error deleting callsign from database")
            End If
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Pending INI settings are written out before the dialog closes.
        objINIFile.Flush()
        Me.Close()
    End Sub

    Private Sub btnFindCallsign_Click(sender As Object, e As EventArgs) Handles btnFindCallsign.Click
        Dim Prompt As DialogCallsignPrompt
        Dim Result As DialogResult
        Dim strCallsign As String
        Dim intIndex As Integer

        Prompt = New DialogCallsignPrompt
        Result = Prompt.ShowDialog
        ' Any result except Cancel counts as a search request.
        If Result <> DialogResult.Cancel Then
            strCallsign = Prompt.strCallsign
            intIndex = lstboxCallsigns.FindStringExact(strCallsign)
            ' FindStringExact returns -1 when no item matches, for example when the list is empty.
            If intIndex = -1 Then
                MessageBox.Show("The search string did not find a matching callsign.")
            Else
                lstboxCallsigns.SetSelected(intIndex, True)
            End If
        End If

    End Sub
End Class
