' Modal prompt form opened by InputBoxF in General. LoadVal fills the label, default text and
' title, then focuses and selects the text box and sounds a beep. The dialog ends with OK from the
' OK button, the Enter key or a scan delivered through IScanable.Scan, and with No from the No
' button or Escape. InputBoxF reads Result.Text on OK and returns "Cancel" on No. While the form
' is open, Inpt refers to it, and the Closing handler clears it.
Imports System.ComponentModel
Imports Intermec.DataCollection

Public Class Input
    Implements IScanable

    Private _AutoValidLength As Integer
    ''' <summary>
    ''' Default and title are applied only when not Nothing, so the designer's values stay
    ''' otherwise; selecting the text lets the first keystroke or scan replace the default.
    ''' </summary>
    Public Sub LoadVal(ByVal Text As String, ByVal defaut As String, ByVal Title As String, ByVal AutoValidLength As Integer)
        _AutoValidLength = AutoValidLength
        Label1.Text = Text


        If Not defaut Is Nothing Then Result.Text = defaut
        If Not Title Is Nothing Then Me.Text = Title
        Result.Focus()
        Result.SelectAll()


        BeepBeep()
    End Sub

    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click

        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub BtnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnNo.Click

        DialogResult = Windows.Forms.DialogResult.No
        Close()
    End Sub

    ''' <summary>
    ''' Handles KeyDown for the text box and the form; Enter acts as the OK button and Escape as the
    ''' No button.
    ''' </summary>
    Private Sub Input_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Result.KeyDown, MyBase.KeyDown


        If e.KeyCode = System.Windows.Forms.Keys.Enter Then BtnOK_Click(sender, e)
        If e.KeyCode = System.Windows.Forms.Keys.Escape Then BtnNo_Click(sender, e)
    End Sub

#Region " Interface IScanable "

    ''' <summary>
    ''' A scanned value replaces whatever was typed and closes the dialog with OK, so InputBoxF
    ''' returns the scan.
    ''' </summary>
    Public Sub Scan(ByVal Value As String) Implements IScanable.Scan


        Result.Text = Value
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Delegate Sub SetScanD(ByVal Value As String)

    Private Sub SetScanf(ByVal Value As String)
    End Sub


    Public Event ButtonClicked As IScanable.ButtonClickedEventHandler Implements IScanable.ButtonClicked

    Public Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain

    End Sub

    Public Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load

    End Sub

#End Region

    ''' <summary>
    ''' Clears the module's Inpt so it no longer points at a closed form.
    ''' </summary>
    Private Sub Input_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Inpt = Nothing


    End Sub
End Class
