''' <summary>
''' Dialog form that reports the user's choice through DialogResult, either OK or No, set before
''' closing so the caller of ShowDialog receives it.
''' </summary>
Public Class ChoixLoc


    ''' <summary>
    ''' Only calls General.BeepBeep and sets no values on the form.
    ''' </summary>
    Public Sub LoadVal()
        General.BeepBeep()
    End Sub

    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub BtnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnNO.Click
        DialogResult = Windows.Forms.DialogResult.No
        Me.Close()
    End Sub
End Class
