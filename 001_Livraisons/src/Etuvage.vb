''' <summary>
''' Modal choice form that closes with DialogResult OK from BtnSech or F1, and No from BtnEtuv or
''' F4, so the caller can branch on the result.
''' </summary>
Public Class Etuvage

    Private Sub BtnSech_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSech.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub BtnEtuv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEtuv.Click
        Me.DialogResult = Windows.Forms.DialogResult.No
        Me.Close()
    End Sub

    ''' <summary>
    ''' F1 and F4 reuse the button handlers, so keyboard and mouse give the same DialogResult.
    ''' </summary>
    Private Sub Input_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.F1 Then
            BtnSech_Click(sender, e)
        End If
        If e.KeyCode = Keys.F4 Then
            BtnEtuv_Click(sender, e)
        End If
    End Sub
End Class
