''' <summary>
''' Number prompt: OK closes with DialogResult.OK only when IsNumeric accepts TextBox1, otherwise
''' the click does nothing; Cancel closes with Cancel, and Load activates the form to bring it
''' forward.
''' </summary>
Public Class inputNo

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If Not IsNumeric(Me.TextBox1.Text) Then
            Return
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub inputNo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Activate()
    End Sub

End Class
