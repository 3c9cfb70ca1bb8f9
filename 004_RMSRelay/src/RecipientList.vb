''' <summary>
''' Small form that opens at the screen position given by the caller and lists the Destination of
''' each DestinationEntry whose DeliveredVia is 0.
''' </summary>
Public Class RecipientList
    Private posX As Integer
    Private posY As Integer
    Private lstDest As List(Of DestinationEntry)
    Public Sub New(ByVal posXarg As Integer, ByVal posYarg As Integer, ByVal lstDestArg As List(Of DestinationEntry))
        InitializeComponent()
        posX = posXarg
        posY = posYarg
        lstDest = lstDestArg
    End Sub
    Private Sub RecipientList_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Left = posX
        Me.Top = posY

        ' Only entries with DeliveredVia equal to 0 are listed, so a list where every entry has
        ' another value leaves the list empty.
        For Each dest As DestinationEntry In lstDest
            If dest.DeliveredVia = 0 Then
                Recipients.Items.Add(dest.Destination)
            End If
        Next
    End Sub
    Private Sub RecipientList_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub
End Class
