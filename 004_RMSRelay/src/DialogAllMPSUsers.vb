' Lists every key from the routing MPS dictionary in a grid, one row per key, with that key's MPS
' names sorted and joined by two spaces. When blnHaveMPS is false, routing information is set up
' first; if that returns an error, the message is shown and the grid is left unfilled.
Option Compare Text

Public Class DialogAllMPSUsers

    Private Sub DialogAllMPSUsers_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If Not blnHaveMPS Then
            Dim strError As String = SetUpRoutingInformation()
            If strError <> "" Then
                blnHaveMPS = False
                MessageBox.Show(strError)
                Return
            End If
        End If

        Me.Cursor = Cursors.WaitCursor

        Dim colMPSList As Dictionary(Of String, List(Of String)) = objRouting.GetMPSList
        grdMPSUsers.Rows.Clear()

        For Each kvpMPSList As KeyValuePair(Of String, List(Of String)) In colMPSList

            Dim objRow As New DataGridViewRow
            objRow.CreateCells(grdMPSUsers)
            objRow.Cells.Item(0).Value = kvpMPSList.Key

            Dim lstMPSs As List(Of String) = kvpMPSList.Value
            ' Sorts the dictionary's own list in place rather than a copy.
            lstMPSs.Sort()

            Dim strMPSs As String = ""
            For Each strMPS As String In lstMPSs
                strMPSs &= strMPS & "  "
            Next

            ' Trim drops the trailing separator, so a list of A and B shows as "A  B".
            objRow.Cells.Item(1).Value = strMPSs.Trim
            grdMPSUsers.Rows.Add(objRow)

        Next

        Me.Cursor = Cursors.Default

    End Sub

End Class
