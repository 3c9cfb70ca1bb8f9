' Lets the user add a Post Office station to synchronize, or edit one, through a dialog built
' around one PoSyncStation object from the caller. Load fills the callsign list from stored mesh
' node JSON, then copies the station's fields into the controls. Save checks the input, writes it
' back into that same object, and stores it packed in the database as an add or an update. It then
' sets DialogResult so the caller can tell OK from Cancel. Option Compare Text makes every = and
' <> on strings here ignore case.
Option Compare Text

Public Class DialogPoSyncStation

    ''' <summary>
    ''' The caller's object; Save writes the edited values straight into it, so the caller sees them
    ''' after OK.
    ''' </summary>
    Private objPoSyncStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation
    ''' <summary>
    ''' True when the station came in with an empty callsign; it picks the add or the update path in
    ''' Save.
    ''' </summary>
    Private blnAddStation As Boolean
    ''' <summary>
    ''' The callsign as loaded, kept so Save can reject a renamed existing station.
    ''' </summary>
    Private strOriginalCallsign As String

    ''' <summary>
    ''' Display name to mesh node, sorted by key, so the callsign list comes out in sorted order.
    ''' </summary>
    Dim dicNodes As New SortedDictionary(Of String, WinlinkServiceClasses.MeshNodeEntry)

    Sub New(argPoSyncStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation)
        InitializeComponent()
        objPoSyncStation = argPoSyncStation

    End Sub


    ''' <summary>
    ''' Mesh nodes load before the stored fields are copied in, so the stored values overwrite
    ''' anything the automatic first-item selection put into the address or password.
    ''' </summary>
    Private Sub DialogPoSyncStation_Load(sender As Object, e As EventArgs) Handles Me.Load

        LoadMeshNodes()

        ' An empty callsign means a new station; the title changes to match.
        strOriginalCallsign = objPoSyncStation.strCallsign
        If objPoSyncStation.strCallsign = "" Then
            blnAddStation = True
            Me.Text = "Add Post Office Station to Synchronize"
        Else
            blnAddStation = False
            Me.Text = "Edit Properties of " & objPoSyncStation.strCallsign
        End If

        chkEnable.Checked = objPoSyncStation.blnEnable
        cmbCallsign.Text = objPoSyncStation.strCallsign
        txtAddress.Text = objPoSyncStation.strAddress
        txtPort.Text = objPoSyncStation.intPort.ToString
        txtPassword.Text = objPoSyncStation.strPassword
        txtNote.Text = objPoSyncStation.strNote

    End Sub

    ''' <summary>
    ''' Checks the raw text first, then the converted values, then duplicates, and closes with OK
    ''' only after the database call returns an empty string.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        If cmbCallsign.Text.Trim = "" Then
            MessageBox.Show("You must specify name", "Name missing", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cmbCallsign.Focus()
            Return
        End If

        If txtAddress.Text.Trim = "" Then
            MessageBox.Show("You must specify an address", "Address missing", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtAddress.Focus()
            Return
        End If

        If txtPort.Text.Trim = "" Then
            MessageBox.Show("You must specify a port number", "Port number required", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtPort.Focus()
            Return
        End If

        ' The port must parse as an Integer here, so the later Convert.ToInt32 on the same trimmed
        ' text will not throw.
        Dim intCheckPort As Integer
        If Not Integer.TryParse(txtPort.Text.Trim, intCheckPort) Then
            MessageBox.Show("The port number must be a whole number", "Invalid port number", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtPort.Focus()
            Return
        End If

        ' A new station must not reuse a stored name, and an edited station keeps its stored name.
        Dim strNewCallsign As String = PoSyncCallsign(cmbCallsign.Text)
        If blnAddStation AndAlso objSQLdatabase.PoSyncGetStation(strNewCallsign) <> "" Then
            MessageBox.Show("Error: A station named " & strNewCallsign & " is already being synchronized", "Duplicate entry", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cmbCallsign.Focus()
            Exit Sub
        End If

        ' With Option Compare Text, changing only the letter case of the name passes this check.
        If Not blnAddStation AndAlso strNewCallsign <> strOriginalCallsign Then
            MessageBox.Show("Error: The name of an existing station cannot be changed here", "Name changed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cmbCallsign.Focus()
            Exit Sub
        End If

        ' The object is updated before the checks below, so a failure there leaves these new
        ' values in the caller's object.
        objPoSyncStation.blnEnable = chkEnable.Checked
        objPoSyncStation.strCallsign = strNewCallsign
        objPoSyncStation.strAddress = txtAddress.Text.Trim
        objPoSyncStation.intPort = Convert.ToInt32(txtPort.Text.Trim)
        objPoSyncStation.strPassword = txtPassword.Text.Trim
        objPoSyncStation.strNote = txtNote.Text.Trim

        ' These repeat the earlier checks on the values as stored, after PoSyncCallsign and
        ' trimming.
        If objPoSyncStation.strCallsign = "" Then
            MessageBox.Show("You must specify a callsign", "Callsign required", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cmbCallsign.Focus()
            Return
        End If

        If objPoSyncStation.strAddress = "" Then
            MessageBox.Show("You must specify an address", "Address required", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtAddress.Focus()
            Return
        End If

        ' The same packed string is passed to whichever database call runs below.
        Dim strPackedPoSyncStation As String = PackPoSyncStation(objPoSyncStation)
        Dim strResult As String

        ' Only new entries are checked for a duplicate address and port.
        If blnAddStation Then

            'if this is a new entry, check for duplicate IP address and port number
            If CheckDupStation(objPoSyncStation) Then
                MessageBox.Show("Error: Another station with the same IP address and port number is already being synchronized", "Duplicate entry", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            Else
                ' A non-empty result is an error text; the dialog then stays open.
                strResult = objSQLdatabase.PoSyncAddStation(objPoSyncStation.strCallsign, objPoSyncStation.blnEnable, strPackedPoSyncStation)
                If strResult <> "" Then
                    MessageBox.Show("Error: " & strResult)
                    Exit Sub
                End If
            End If

        Else
            'update an existing entry
            strResult = objSQLdatabase.PoSyncUpdateStation(objPoSyncStation.strCallsign, objPoSyncStation.blnEnable, strPackedPoSyncStation)
            ' Update is keyed by callsign, which the rename check above holds to the original.
            If strResult <> "" Then
                MessageBox.Show("Error updating entry for " & objPoSyncStation.strCallsign & " -- " & strResult)
                Exit Sub
            End If

        End If

        ' Runs only after a successful add or update.
        objINIFile.Flush()

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()


    End Sub

    ''' <summary>
    ''' Returns True on the first stored station whose port matches and whose host also matches. If
    ''' either side has no resolved IP, the address text is compared, case-insensitively:
    ''' node1.local.mesh:8772 matches NODE1.local.mesh:8772. Otherwise CompareIP decides on the two
    ''' IPs.
    ''' </summary>
    Private Function CheckDupStation(objCheckStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) As Boolean

        For Each kvp As KeyValuePair(Of String, RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) In dicPoSyncStations
            Dim objSyncStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = kvp.Value

            ' Or evaluates both sides; either empty IP sends the pair to the text comparison.
            If objSyncStation.strIP = "" Or objCheckStation.strIP = "" Then
                'check addresses when no IP is resolved
                If objSyncStation.strAddress = objCheckStation.strAddress And objSyncStation.intPort = objCheckStation.intPort Then
                    Return True
                End If
            Else
                'check IP addresses
                If CompareIP(objSyncStation.strIP, objCheckStation.strIP) And objSyncStation.intPort = objCheckStation.intPort Then
                    Return True
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Leaves the station object untouched, since fields are only copied back in Save.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The node list is reloaded after the update dialog closes, so new nodes show without
    ''' reopening this dialog.
    ''' </summary>
    Private Sub btnUpdateMeshNodes_Click(sender As Object, e As EventArgs) Handles btnUpdateMeshNodes.Click

        Dim objDialogUpdate As New DialogUpdateMeshNodes
        objDialogUpdate.ShowDialog()

        LoadMeshNodes()

    End Sub

    ''' <summary>
    ''' Picking a node copies its ip into the address. The password is cleared even when the item is
    ''' not in dicNodes.
    ''' </summary>
    Private Sub cmbCallsign_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCallsign.SelectedIndexChanged

        Dim intIndex As Integer = cmbCallsign.SelectedIndex

        If intIndex >= 0 Then
            Dim strItem As String = cmbCallsign.Items(intIndex).ToString
            Dim objMeshNodeEntry As WinlinkServiceClasses.MeshNodeEntry

            If dicNodes.ContainsKey(strItem) Then
                objMeshNodeEntry = dicNodes(strItem)
                txtAddress.Text = objMeshNodeEntry.ip
            End If

            txtPassword.Text = ""

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds dicNodes and the list from the RelayMeshNodes table each time, keeping any typed
    ''' callsign text.
    ''' </summary>
    Private Sub LoadMeshNodes()

        'if the user has entered his own text, then preserve it through the reloading processs
        Dim strPreserved As String = cmbCallsign.Text

        Dim lstAllJson As List(Of String) = objSQLdatabase.GetAllJson("SELECT Json FROM RelayMeshNodes;")
        Dim lstMeshNodeEntry As New List(Of WinlinkServiceClasses.MeshNodeEntry)

        dicNodes.Clear()
        cmbCallsign.Items.Clear()

        For Each strItem As String In lstAllJson
            Dim objMeshEntry As WinlinkServiceClasses.MeshNodeEntry = WinlinkInterop.JsonSerializer(Of WinlinkServiceClasses.MeshNodeEntry).DeSerialize(strItem)

            ' For ServiceName rms and ip node7.local.mesh, the key becomes "rms - node7".
            objMeshEntry.DisplayName = objMeshEntry.ServiceName & " - " & objMeshEntry.ip.Replace(".local.mesh", "")

            ' When two nodes share a display name, only the first one read is kept.
            If dicNodes.ContainsKey(objMeshEntry.DisplayName) = False Then
                dicNodes.Add(objMeshEntry.DisplayName, objMeshEntry)
            End If
        Next

        For Each kvp As KeyValuePair(Of String, WinlinkServiceClasses.MeshNodeEntry) In dicNodes
            cmbCallsign.Items.Add(kvp.Key)
        Next

        ' With nothing typed and at least one node, the first item is selected, which raises
        ' SelectedIndexChanged and fills the address.
        If strPreserved = "" And dicNodes.Count > 0 Then
            cmbCallsign.SelectedIndex = 0
        Else
            cmbCallsign.Text = strPreserved
        End If


    End Sub
End Class
