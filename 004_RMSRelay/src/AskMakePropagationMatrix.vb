Public Class AskMakePropagationMatrix

    ''' <summary>
    ''' Stays at DialogResult.None unless a button is pressed, so closing from the title bar gives
    ''' neither Yes nor No.
    ''' </summary>
    Public enmResult As System.Windows.Forms.DialogResult

    ''' <summary>
    ''' Callers read this after the form closes to learn the choice.
    ''' </summary>
    Public Property Result() As System.Windows.Forms.DialogResult
        Get
            Return enmResult
        End Get
        Set(ByVal Value As System.Windows.Forms.DialogResult)
        End Set
    End Property

    Private Sub btnRebuild_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRebuild.Click
        ' Yes means rebuild the propagation matrix now.
        enmResult = System.Windows.Forms.DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub btnWaitTillLater_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWaitTillLater.Click
        ' No means put the rebuild off until later.
        enmResult = System.Windows.Forms.DialogResult.No
        Me.Close()
    End Sub

End Class
