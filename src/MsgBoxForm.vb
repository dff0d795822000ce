Public Class MsgBoxForm

    ''' <summary>
    ''' MsgBox2 turns KeyPreview on, so any key pressed while the message is shown closes it.
    ''' </summary>
    Private Sub MsgBoxForm_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opened from a hotkey while another window has focus, so it brings itself to the front.
    ''' </summary>
    Private Sub MsgBoxForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Activate()
    End Sub

End Class
