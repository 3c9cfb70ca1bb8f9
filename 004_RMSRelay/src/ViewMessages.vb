' Lists messages from the local database in a grid and shows the selected message's header and
' body in a text box. The view type given to the constructor decides which messages appear
' (waiting to be sent, waiting for local pickup, or forwarded via HF). The view type and the
' global operating mode together decide which menu items are enabled. Load restores the window
' layout and starts tmrView, whose first tick builds the grid through RefreshDataGrid; a selection
' change stores the message ID and starts tmrGetMessage, whose tick calls ShowMessage. A counter
' lock (LockList/UnlockList) keeps grid rebuilds, selection handling and message display from
' running inside one another, and Option Compare Text makes the "=" and "<>" string comparisons
' here case-insensitive.
Option Compare Text

Imports System.IO

Public Class ViewMessages

    ''' <summary>
    ''' Message last loaded by ShowMessage; mnuAttachments reads its Attachments, and it is set to
    ''' Nothing, with mnuAttachments disabled, when the message cannot be found.
    ''' </summary>
    Private objLocalMessage As LocalMessage
    Private blnReadingNew As Boolean
    ''' <summary>
    ''' True while RefreshDataGrid rebuilds the grid, so SelectionChanged ignores the selections the
    ''' rebuild causes; it is cleared only after a list with at least one row has been loaded.
    ''' </summary>
    Private blnNewListInProcess As Boolean
    Private blnNewMessage As Boolean
    ''' <summary>
    ''' ID of the currently selected message, used by ShowMessage and mnuFowardedTo; an empty string
    ''' means no usable selection.
    ''' </summary>
    Private strMessageId As String = ""
    Private enmViewType As ViewType
    ''' <summary>
    ''' Number of current holders of the list lock; it is 0 when free and never held by more than
    ''' one caller, because LockList undoes any second increment.
    ''' </summary>
    Private intLockCount As Integer = 0

    ''' <summary>
    ''' Grid column indexes 0 to 11; they must stay distinct and below intColumnCount, which
    ''' RefreshDataGrid uses as the grid's ColumnCount.
    ''' </summary>
    Private intColTimestamp As Integer = 0
    Private intColMessageID As Integer = 1
    Private intColCSize As Integer = 2
    Private intColAttachments As Integer = 3
    Private intColSource As Integer = 4
    Private intColSender As Integer = 5
    Private intColTo As Integer = 6
    Private intColMPS As Integer = 7
    Private intColFwdTo As Integer = 8
    Private intColTryCount As Integer = 9
    Private intColHoldingRMS As Integer = 10
    Private intColSubject As Integer = 11
    Private intColumnCount As Integer = 12

    ''' <summary>
    ''' The view type is fixed for the life of the form and is read again by Load, RefreshDataGrid
    ''' and AddMessageToDataGrid.
    ''' </summary>
    Public Sub New(enmArgViewType As ViewType)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        enmViewType = enmArgViewType
    End Sub

    Private Sub ViewMessages_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The INI strings are converted implicitly to Integer, so a stored value that is not
        ' numeric would throw here; the defaults give a 900 x 500 window at 200,200.
        Me.Top = objINIFile.GetString("View Form", "Top", "200")
        Me.Left = objINIFile.GetString("View Form", "Left", "200")
        Me.Width = objINIFile.GetString("View Form", "Width", "900")
        Me.Height = objINIFile.GetString("View Form", "Height", "500")

        ' Splitter position is restored from the same INI section that FormClosed writes it to.
        objSplitter.SplitterDistance = objINIFile.GetString("View Form", "Splitter", "200")

        ' Stays disabled until ShowMessage loads a message that has attachments.
        mnuAttachments.Enabled = False

        ' Only the waiting-to-be-sent view enables route, forwarding and path-reset commands; both
        ' other views disable them.
        If enmViewType = ViewType.MessagesWaitingToBeSent Then

            mnuComputeRoute.Enabled = True
            mnuFowardedTo.Enabled = True
            mnuResetPath.Enabled = True
        ElseIf enmViewType = ViewType.MessagesForwardedViaHF Then

            mnuComputeRoute.Enabled = False
            mnuFowardedTo.Enabled = False
            mnuResetPath.Enabled = False
        Else

            mnuComputeRoute.Enabled = False
            mnuFowardedTo.Enabled = False
            mnuResetPath.Enabled = False
        End If
        ' PostOffice and LocalStore modes override the view type and always disable the three
        ' relay commands.
        If enmOperatingMode = OperatingMode.PostOffice Or enmOperatingMode = OperatingMode.LocalStore Then

            mnuComputeRoute.Enabled = False
            mnuFowardedTo.Enabled = False
            mnuResetPath.Enabled = False
        End If

        If enmViewType = ViewType.MessagesWaitingToBeSent Then

            Me.Text = "Pending messages waiting to be sent to another RMS"

        ElseIf enmViewType = ViewType.MessagesForwardedViaHF Then

            Me.Text = "Messages forwarded via HF"
        Else
            Me.Text = "Pending messages waiting to be picked up by local users"
        End If

        ' The grid is filled on tmrView's first tick rather than here, so the form can appear
        ' before the database is read.
        tmrView.Start()

    End Sub

    Private Sub ViewMessages_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If Not WindowState = FormWindowState.Minimized Then

            ' Columns exist only after RefreshDataGrid has run, so before then the count is 0 and
            ' intColSubject would be out of range; with a client width of 900 the Subject column
            ' gets 460 pixels.
            If grdMessageList.Columns.Count > 6 Then
                grdMessageList.Columns(intColSubject).Width = ClientRectangle.Width - 440
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds columns and rows from the database, sorts newest first, selects the top row and
    ''' starts tmrGetMessage to display it.
    ''' </summary>
    Private Sub RefreshDataGrid()

        Dim lstPendingMessages As List(Of PendingMessageEntry)
        Dim lstPendingMessageIDs As List(Of String)
        Dim stcRegisterEntries() As RegisterEntry
        blnReadingNew = False
        ' Set before the grid is cleared so SelectionChanged events raised by the rebuild do not
        ' change strMessageId.
        blnNewListInProcess = True

        ' Stops any pending display so ShowMessage cannot run against a grid that is being
        ' rebuilt.
        tmrGetMessage.Enabled = False

        txtMessage.Clear()
        txtMessage.Refresh()

        With grdMessageList

            ' Clearing the columns also removes every row, so the whole layout is created again on
            ' each refresh.
            .Columns.Clear()
            .Refresh()
            .ColumnCount = intColumnCount

            .Columns(intColTimestamp).HeaderText = "Timestamp"
            .Columns(intColTimestamp).Width = 100
            ' The format applies only when the cell holds a date value.
            .Columns(intColTimestamp).DefaultCellStyle.Format = "yyyy/MM/dd HH:mm"

            .Columns(intColMessageID).HeaderText = "MessageId"
            .Columns(intColMessageID).Width = 170

            .Columns(intColCSize).HeaderText = "CSize"
            .Columns(intColCSize).Width = 60

            .Columns(intColAttachments).HeaderText = "#"
            .Columns(intColAttachments).Width = 20

            .Columns(intColSource).HeaderText = "Source"
            .Columns(intColSource).Width = 90

            .Columns(intColSender).HeaderText = "Sender"
            .Columns(intColSender).Width = 90

            .Columns(intColTo).HeaderText = "To"
            .Columns(intColTo).Width = 90

            .Columns(intColMPS).HeaderText = "MPS"
            .Columns(intColMPS).Width = 55

            .Columns(intColFwdTo).HeaderText = "Fwd. To"
            .Columns(intColFwdTo).Width = 55

            .Columns(intColTryCount).HeaderText = "Tries"
            .Columns(intColTryCount).Width = 35

            .Columns(intColHoldingRMS).HeaderText = "Failed"
            .Columns(intColHoldingRMS).Width = 55

            .Columns(intColSubject).HeaderText = "Subject"
            .Columns(intColSubject).Width = ClientRectangle.Width - 495 ' Leaving room for standard optional columns

            ' Chooses the set of message IDs allowed into the grid: local pickups for the pickup
            ' view, an empty set for the other views in PostOffice or LocalStore mode, and pending
            ' outbound messages otherwise.
            If enmViewType = ViewType.MessagesWaitingToBePickedUp Then

                lstPendingMessages = objLocalDatabase.GetPendingLocalMessages
            ElseIf enmOperatingMode = OperatingMode.LocalStore Or
                   enmOperatingMode = OperatingMode.PostOffice Then

                lstPendingMessages = New List(Of PendingMessageEntry)
            Else
                lstPendingMessages = objLocalDatabase.GetPendingOutboundMessagesList(True, True, True, False)
            End If

            ' List.Contains in AddMessageToDataGrid uses ordinal equality, so these IDs must match
            ' the register IDs exactly, including case.
            lstPendingMessageIDs = New List(Of String)
            For Each objEntry In lstPendingMessages
                lstPendingMessageIDs.Add(objEntry.strMessageId)
            Next

            ' Every register entry is read; the pending ID list only filters it, and the HF view
            ' ignores that list.
            stcRegisterEntries = objLocalDatabase.GetAllEntries

            ' With no register entries at all, the grid stays empty and a notice is shown instead.
            If stcRegisterEntries.Count > 0 Then
                If enmViewType = ViewType.MessagesForwardedViaHF Then

                    AddHFForwardedMessageToDataGrid(stcRegisterEntries)
                Else
                    AddMessageToDataGrid(stcRegisterEntries, lstPendingMessageIDs)
                End If
            Else
                txtMessage.Text = "There are no messages in the local database..."
            End If

            lblStatus.Text = "Messages found: " & grdMessageList.Rows.Count.ToString

            sbrViewMessages.Refresh()

            ' Rows are sorted newest first, then the first row is selected and the last row, when
            ' it is a different row, is deselected.
            If .Rows.Count > 0 Then

                .Sort(grdMessageList.Columns(intColTimestamp), System.ComponentModel.ListSortDirection.Descending)

                .Rows(0).Selected = True

                If (.Rows.Count > 1) Then .Rows(grdMessageList.Rows.Count - 1).Selected = False

                Try

                    ' Reading the first selected row can fail when nothing is selected; the ID
                    ' then becomes empty and ShowMessage reports no selection.
                    strMessageId = CStr(.SelectedRows(0).Cells(intColMessageID).Value)
                Catch
                    strMessageId = ""
                End Try

                ' The flag is cleared only here, after the selection above, so SelectionChanged
                ' starts reacting again from this point on.
                blnNewListInProcess = False

                tmrGetMessage.Start()

            End If
        End With

    End Sub

    ''' <summary>
    ''' Adds one row for each register entry whose ID is in the pending list and which passes the
    ''' view's routing test; each entry has its own Try so a failing entry is logged and the loop
    ''' moves on.
    ''' </summary>
    Private Sub AddMessageToDataGrid(stcRegisterEntries() As RegisterEntry, lstPendingMsgID As List(Of String))

        If grdMessageList IsNot Nothing Then
            If grdMessageList.Columns.Count > 0 Then
                grdMessageList.Rows.Clear()

                Dim objRegisterEntry As RegisterEntry
                Dim strMessageId As String
                Dim strMPS As String
                Dim objHoldMsg As structHoldMessage
                Dim strMsg As String

                Dim lstDestinations As List(Of DestinationEntry)

                For Each objRegisterEntry In stcRegisterEntries

                    ' strMsg records the last step reached for the error text; it is reset for
                    ' each entry.
                    strMsg = "Start"

                    If lstPendingMsgID.Contains(objRegisterEntry.MessageId) Then
                        Try
                            strMessageId = objRegisterEntry.MessageId
                            Dim blnAddToList As Boolean = False

                            ' In PostOffice and LocalStore modes every pending entry is listed,
                            ' with no MPS and no failure information.
                            If enmOperatingMode = OperatingMode.PostOffice Or enmOperatingMode = OperatingMode.LocalStore Then

                                strMPS = ""
                                objHoldMsg = Nothing
                                blnAddToList = True
                            Else
                                strMPS = GetMidRMS(strMessageId)
                                objHoldMsg = MessageFailureInfo(strMessageId)

                                ' Sent view: MPS is not this station's callsign and the message is
                                ' not a local pickup. Pickup view: MPS equals the callsign, or the
                                ' message is a local pickup. For example, with MPS equal to
                                ' strBaseCallsign the row shows only in the pickup view; the
                                ' comparison ignores case.
                                If (enmViewType = ViewType.MessagesWaitingToBeSent And
                                    Not strMPS = strBaseCallsign AndAlso
                                    Not objLocalDatabase.LocalPickupMessage(strMessageId)) Or
                                   (enmViewType = ViewType.MessagesWaitingToBePickedUp And strMPS = strBaseCallsign) Or
                                   (enmViewType = ViewType.MessagesWaitingToBePickedUp And objLocalDatabase.LocalPickupMessage(strMessageId)) Then

                                    blnAddToList = True
                                End If
                            End If
                            If blnAddToList Then
                                Dim objRow As New DataGridViewRow
                                objRow.CreateCells(grdMessageList)

                                With objRow
                                    strMsg = "intColTimestamp"
                                    .Cells(intColTimestamp).Value = objRegisterEntry.Time

                                    strMsg = "intColMessageID"
                                    .Cells(intColMessageID).Value = strMessageId

                                    .Cells(intColCSize).Value = objRegisterEntry.CSize

                                    strMsg = "intColAttachments"

                                    ' Attachment is a string flag; under Option Compare Text both
                                    ' "True" and "true" mark the row with X.
                                    If objRegisterEntry.Attachment = "True" Then

                                        .Cells(intColAttachments).Value = "X"
                                    Else
                                        .Cells(intColAttachments).Value = " "
                                    End If

                                    strMsg = "Source"
                                    .Cells(intColSource).Value = objRegisterEntry.Source

                                    strMsg = "Sender"
                                    .Cells(intColSender).Value = objRegisterEntry.Sender

                                    lstDestinations = objLocalDatabase.GetDestinationList(objRegisterEntry.MessageId)

                                    strMsg = "To"

                                    ' Only the first destination is shown; with three destinations
                                    ' "A" is displayed as "A...".
                                    If lstDestinations.Count > 1 Then
                                        .Cells(intColTo).Value = lstDestinations(0).Destination & "..."
                                    ElseIf lstDestinations.Count > 0 Then
                                        .Cells(intColTo).Value = lstDestinations(0).Destination
                                    Else
                                        .Cells(intColTo).Value = ""
                                    End If

                                    strMsg = "MPS"

                                    ' When no MPS was found and the first destination holds "@",
                                    ' the row shows "CMS" in the MPS column.
                                    If lstDestinations.Count > 0 Then

                                        If strMPS = "" And lstDestinations(0).Destination.Contains("@") Then

                                            strMPS = "CMS"
                                        End If
                                    End If
                                    .Cells(intColMPS).Value = strMPS

                                    strMsg = "FwdTo"
                                    .Cells(intColFwdTo).Value = ""
                                    strMsg = "Hold"
                                    ' In PostOffice and LocalStore modes objHoldMsg is Nothing,
                                    ' and a result whose strRMS is Nothing is treated the same
                                    ' way: 0 tries and no failed RMS.
                                    If IsNothing(objHoldMsg) OrElse IsNothing(objHoldMsg.strRMS) Then
                                        .Cells(intColTryCount).Value = "0"
                                        .Cells(intColHoldingRMS).Value = ""
                                    Else
                                        .Cells(intColTryCount).Value = objHoldMsg.intFailureCount.ToString
                                        .Cells(intColHoldingRMS).Value = objHoldMsg.strRMS
                                    End If

                                    strMsg = "Subject"
                                    .Cells(intColSubject).Value = objRegisterEntry.Subject

                                    grdMessageList.Rows.Add(objRow)
                                End With
                                strMsg = "End"
                            End If
                        Catch
                            ' The logged text names the last step reached and the grid's column
                            ' count; after logging, the loop continues with the next entry.
                            Exception(" (" & strMsg & " # col " & grdMessageList.Columns.Count.ToString & ") : " & Err.Description, False)
                        End Try
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loops over every register entry against every destination record and adds one row for each
    ''' Radio delivery of that message, so a message sent by radio to two stations gives two rows,
    ''' each with its own Fwd. To value.
    ''' </summary>
    Private Sub AddHFForwardedMessageToDataGrid(stcRegisterEntries() As RegisterEntry)
        ' Messages forwarded via HF must have a record in the Destinations database

        grdMessageList.Rows.Clear()

        Dim objRegisterEntry As New RegisterEntry
        Dim objDestinationEntry As New DestinationEntry
        Dim strMessageId As String
        Dim strMPS As String
        Dim lstDestinations As List(Of DestinationEntry)

        ' The full destination table is read once here, while the To column below still queries
        ' the destinations of each matching message.
        Dim lstDestinationEntries As List(Of DestinationEntry) = objLocalDatabase.GetDestinationsList()

        For Each objRegisterEntry In stcRegisterEntries

            strMessageId = objRegisterEntry.MessageId
            ' The MPS is worked out once per message and is shared by all of that message's rows.
            strMPS = GetMidRMS(strMessageId)

            For Each objDestinationEntry In lstDestinationEntries

                ' Under Option Compare Text the message ID match ignores case.
                If objDestinationEntry.MessageId = strMessageId And
                   objDestinationEntry.DeliveredVia = MessageDeliveryMethod.Radio Then

                    Dim objRow As New DataGridViewRow
                    objRow.CreateCells(grdMessageList)

                    With objRow
                        .Cells(intColTimestamp).Value = objRegisterEntry.Time

                        .Cells(intColMessageID).Value = strMessageId

                        .Cells(intColCSize).Value = objRegisterEntry.CSize

                        If objRegisterEntry.Attachment = "True" Then

                            .Cells(intColAttachments).Value = "X"
                        Else
                            .Cells(intColAttachments).Value = " "
                        End If

                        .Cells(intColSource).Value = objRegisterEntry.Source

                        .Cells(intColSender).Value = objRegisterEntry.Sender

                        lstDestinations = objLocalDatabase.GetDestinationList(objRegisterEntry.MessageId)

                        If lstDestinations.Count > 1 Then
                            .Cells(intColTo).Value = lstDestinations(0).Destination & "..."
                        ElseIf lstDestinations.Count > 0 Then
                            .Cells(intColTo).Value = lstDestinations(0).Destination
                        Else
                            .Cells(intColTo).Value = ""
                        End If

                        If lstDestinations.Count > 0 Then

                            If strMPS = "" And lstDestinations(0).Destination.Contains("@") Then

                                strMPS = "CMS"
                            End If
                        End If
                        .Cells(intColMPS).Value = strMPS

                        ' The retry and failure columns stay blank because this view lists
                        ' deliveries that have already been made.
                        .Cells(intColFwdTo).Value = objDestinationEntry.ForwardedTo
                        .Cells(intColTryCount).Value = ""
                        .Cells(intColHoldingRMS).Value = ""
                        .Cells(intColSubject).Value = objRegisterEntry.Subject

                        grdMessageList.Rows.Add(objRow)
                    End With
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' When the lock is held, for example by a rebuild that clears the grid, the event is ignored.
    ''' Otherwise the first selected row's ID is stored and the display is left to tmrGetMessage.
    ''' </summary>
    Private Sub grdMessageList_SelectionChanged(sender As Object, e As EventArgs) Handles grdMessageList.SelectionChanged

        If LockList() Then

            txtMessage.Clear()

            If Not blnNewListInProcess AndAlso grdMessageList.Rows.Count > 0 Then

                Try
                    strMessageId = CStr(grdMessageList.SelectedRows(0).Cells(intColMessageID).Value)
                Catch
                    strMessageId = ""
                End Try

                ' tmrGetMessage is used as a one-shot: its tick handler stops it before showing
                ' the message.
                tmrGetMessage.Start()

            End If

            UnlockList()
        End If
    End Sub

    ''' <summary>
    ''' Only reachable while enabled, which ShowMessage allows only after loading a message that has
    ''' attachments, so objLocalMessage is set.
    ''' </summary>
    Private Sub mnuAttachments_Click(sender As Object, e As EventArgs) Handles mnuAttachments.Click

        Dim objDisplayAttachments As New Attachments

        objDisplayAttachments.View(objLocalMessage.Attachments)

    End Sub

    Private Sub mnuClose_Click(sender As Object, e As EventArgs) Handles mnuClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Deletes each selected message's database record and its .mime file, then rebuilds the grid
    ''' while still holding the lock and asks for a message queue scan. If the lock is busy, nothing
    ''' is deleted even after confirmation.
    ''' </summary>
    Private Sub mnuDelete_Click(sender As Object, e As EventArgs) Handles mnuDelete.Click
        ' Allow the selected message to be removed from the database
        Dim strMessageId As String

        If MsgBox("Confirm deleting the selected message(s)...", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            If LockList() Then
                For Each objRow As DataGridViewRow In grdMessageList.SelectedRows
                    strMessageId = CStr(objRow.Cells(intColMessageID).Value)

                    lblStatus.Text = "Deleting " & strMessageId
                    sbrViewMessages.Refresh()

                    objLocalDatabase.RemoveMessage(strMessageId, False)

                    Try
                        ' The path is built by concatenation, so strExecutionDirectory must end
                        ' with a separator; a failed file delete is logged and the remaining
                        ' messages are still processed.
                        If File.Exists(strExecutionDirectory & "Messages\" & strMessageId & ".mime") Then File.Delete(strExecutionDirectory & "Messages\" & strMessageId & ".mime")
                    Catch
                        Exception("[ViewMessages:mnuDelete_Click] " & Err.Description, False)
                    End Try
                Next
                RefreshDataGrid()
                UnlockList()
                ForceMessageQueueScan()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the stored strMessageId from the last handled selection, not a fresh read of the grid.
    ''' </summary>
    Private Sub mnuFowardedTo_Click(sender As Object, e As EventArgs) Handles mnuFowardedTo.Click

        If strMessageId <> "" Then

            MsgBox(objLocalDatabase.GetForwardedToList(strMessageId), MsgBoxStyle.OkOnly, "Forwarding Status for " & strMessageId)
        Else
            MsgBox("No message selected...")
        End If
    End Sub

    Private Sub mnuRefresh_Click(sender As Object, e As EventArgs) Handles mnuRefresh.Click
        If LockList() Then
            RefreshDataGrid()
            UnlockList()
        End If
    End Sub

    ''' <summary>
    ''' If the lock is busy when this fires, the message is not shown, and the timer is already
    ''' stopped, so it will not retry on its own.
    ''' </summary>
    Private Sub tmrGetMessage_Tick(sender As Object, e As EventArgs) Handles tmrGetMessage.Tick

        tmrGetMessage.Stop()
        ' Closing the form clears the grid's selection, which starts this timer once more after the close.
        If IsDisposed OrElse Not Visible Then Exit Sub

        If LockList() Then
            ShowMessage()
            UnlockList()
        End If
    End Sub

    ''' <summary>
    ''' Loads strMessageId into a new LocalMessage and shows its header, a separator and its body.
    ''' Header "A" and body "B" become "A", CRLF, CRLF, "B", so there is always at least one blank
    ''' line between them.
    ''' </summary>
    Private Sub ShowMessage()

        Try

            txtMessage.Clear()

            objLocalMessage = New LocalMessage

            If strMessageId <> "" Then
                If objLocalMessage.GetMessage(strMessageId) Then
                    Dim sb As New System.Text.StringBuilder
                    sb.Append(objLocalMessage.Header)

                    If Not objLocalMessage.Header.EndsWith(vbCrLf) Then

                        sb.Append(vbCrLf)
                    End If

                    If Not objLocalMessage.Body.StartsWith(vbCrLf) Then

                        sb.Append(vbCrLf)
                    End If

                    sb.Append(objLocalMessage.Body)

                    txtMessage.Text = sb.ToString
                    ' Moves the caret to the start so the top of the message is in view.
                    txtMessage.Select(0, 0)

                    txtMessage.ScrollToCaret()

                    If objLocalMessage.Attachments.Count > 0 Then
                        mnuAttachments.Enabled = True
                    Else
                        mnuAttachments.Enabled = False
                    End If

                Else
                    ' A message that cannot be loaded is removed from the database, but its row
                    ' stays in the grid until the next refresh.
                    txtMessage.Text = "<message not found>"

                    objLocalMessage = Nothing
                    mnuAttachments.Enabled = False
                    objLocalDatabase.RemoveMessage(strMessageId, False)
                End If
            Else
                ' An empty ID comes from a selection that could not be read.
                MsgBox("No message selected", MsgBoxStyle.Information)
            End If

        Catch
            ' Any error while displaying closes the whole form after the message box.
            MsgBox("[ShowMessage] Program error: " & Err.Description)
            Close()
        End Try
    End Sub

    Private Sub tmrRefresh_Tick(sender As Object, e As EventArgs) Handles tmrRefresh.Tick
        Static intRefreshTicks As Integer
        intRefreshTicks = intRefreshTicks + 1
    End Sub

    ''' <summary>
    ''' One-shot that performs the first load. blnListLoaded is set before the lock is tried, so no
    ''' later tick loads again, even if this first LockList returns False.
    ''' </summary>
    Private Sub tmrView_Tick(sender As Object, e As EventArgs) Handles tmrView.Tick
        Static blnListLoaded As Boolean

        tmrView.Stop()

        If blnListLoaded = False Then
            blnListLoaded = True
            If LockList() Then
                RefreshDataGrid()
                UnlockList()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The layout is saved only in the Normal window state, so a minimized or maximized form keeps
    ''' the last normal bounds in the INI file. The global reference dlgViewMessages is then
    ''' cleared.
    ''' </summary>
    Private Sub ViewMessages_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

        If Me.WindowState = FormWindowState.Normal Then

            objINIFile.WriteString("View Form", "Top", Me.Top.ToString)
            objINIFile.WriteString("View Form", "Left", Me.Left.ToString)
            objINIFile.WriteString("View Form", "Width", Me.Width.ToString)
            objINIFile.WriteString("View Form", "Height", Me.Height.ToString)
            objINIFile.WriteString("View Form", "Splitter", objSplitter.SplitterDistance.ToString)
        End If

        dlgViewMessages = Nothing

    End Sub

    ''' <summary>
    ''' A non-blocking lock: the first caller gets True and holds it; any call while it is held gets
    ''' False with the count unchanged. Only a caller that got True may call UnlockList.
    ''' </summary>
    Private Function LockList() As Boolean
        intLockCount += 1
        If intLockCount = 1 Then
            Return True
        Else
            intLockCount -= 1
            Return False
        End If
    End Function

    ''' <summary>
    ''' Never lets the count go below zero, so an extra unlock does nothing.
    ''' </summary>
    Private Sub UnlockList()
        If intLockCount > 0 Then intLockCount -= 1
    End Sub

    ''' <summary>
    ''' Resets the recorded RMS path of the first selected row's message after confirmation, then
    ''' restarts tmrGetMessage so the text box is reloaded for strMessageId.
    ''' </summary>
    Private Sub mnuResetPath_Click(sender As Object, e As EventArgs) Handles mnuResetPath.Click

        Dim strSelectedMessageID As String

        If grdMessageList.SelectedRows.Count <> 0 Then

            strSelectedMessageID = CStr(grdMessageList.SelectedRows.Item(0).Cells(intColMessageID).Value)

            If strSelectedMessageID IsNot Nothing AndAlso strSelectedMessageID <> "" Then

                If MsgBox("Message to be reset: " & strSelectedMessageID & vbCrLf &
                            "Reset list of RMS that this message has ben forwarded through?" & vbCrLf &
                            "This will allow the message to be relayed through RMS it has already passed through." & vbCrLf &
                            "This can be done to allow another attempt to deliver a message that's tried many paths.",
                            MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                    If LocalMessage.ResetPath(strSelectedMessageID) Then
                        tmrGetMessage.Start()
                        MsgBox("The RMS path was successfully reset.")

                    Else
                        MsgBox("An error occurred while trying to reset the message path.")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the modal route window for the first selected message only when the database returns
    ''' it; otherwise the click does nothing.
    ''' </summary>
    Private Sub mnuComputeRoute_Click(sender As Object, e As EventArgs) Handles mnuComputeRoute.Click

        Dim strSelectedMessageID As String

        If grdMessageList.SelectedRows.Count <> 0 Then

            strSelectedMessageID = CStr(grdMessageList.SelectedRows.Item(0).Cells(intColMessageID).Value)

            If strSelectedMessageID IsNot Nothing AndAlso strSelectedMessageID <> "" Then

                If objLocalDatabase.GetLocalMessage(strSelectedMessageID) IsNot Nothing Then
                    Dim objShowComputedRoute As New ShowComputedRoute(strSelectedMessageID)
                    objShowComputedRoute.ShowDialog()
                End If
            End If
        End If
    End Sub
End Class
