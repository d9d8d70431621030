''' <summary>
''' Shows a message and waits for an answer, either with a single OK button or with a Yes/No pair.
''' LoadVal fills the text, picks the button set and records the mode in _Ok. Clicking a button,
''' pressing Enter or Escape, or calling ScanStart all go through the same two click handlers, which
''' set DialogResult and close the form. Closing clears the shared General.Messa reference.
''' </summary>
Public Class Mess
    Private _Ok As Boolean
    Private _ValidOnScan As Boolean
    Public Delegate Sub CloseDe()
    Private WithEvents TimClick As Timer

    Private Const BM_SETSTATE As Integer = 243
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONUP As Integer = &H202

    Public Declare Function SendMessage Lib "coredll.dll" (ByVal hWnd As IntPtr, _
                                                ByVal Msg As Int32, _
                                                ByVal wParam As Int32, ByVal lParam As Int32) As IntPtr

    Private Const BM_CLICK As Int64 = &HF5

    ''' <summary>
    ''' Both the buttons and their key labels follow Ok: OK mode shows BtnOK and LbENT, and Yes/No
    ''' mode shows BtnYes, BtnNo, LbESC and LbENTER. A Nothing Title keeps the current caption.
    ''' </summary>
    Public Sub LoadVal(ByVal Text As String, ByVal Ok As Boolean, ByVal Title As String, ByVal ValidOnScan As Boolean)
        _ValidOnScan = ValidOnScan
        Me.Label1.Text = Text
        If Not Title Is Nothing Then
            Me.Text = Title
        End If
        If Ok Then
            Me.BtnOK.Visible = True
            Me.BtnNo.Visible = False
            Me.BtnYes.Visible = False
            Me.LbENT.Visible = True
            Me.LbESC.Visible = False
            Me.LbENTER.Visible = False
        Else
            Me.BtnOK.Visible = False
            Me.BtnNo.Visible = True
            Me.BtnYes.Visible = True
            Me.LbENT.Visible = False
            Me.LbESC.Visible = True
            Me.LbENTER.Visible = True
        End If
        ' The click handler and ScanStart read _Ok later to choose between OK and Yes.
        _Ok = Ok
        General.BeepBeep()
    End Sub

    ''' <summary>
    ''' BtnOK and BtnYes share this handler, so _Ok decides the result: True gives OK, False gives
    ''' Yes.
    ''' </summary>
    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click, BtnYes.Click
        If _Ok Then
            DialogResult = Windows.Forms.DialogResult.OK
        Else
            DialogResult = Windows.Forms.DialogResult.Yes
        End If
        Me.Close()
    End Sub

    Private Sub BtnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnNo.Click
        DialogResult = Windows.Forms.DialogResult.No
        Me.Close()
    End Sub

    Private Sub Mess_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        General.Messa = Nothing
    End Sub

    ''' <summary>
    ''' Enter and Escape do nothing unless LoadVal was called with ValidOnScan True.
    ''' </summary>
    Private Sub Input_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If _ValidOnScan Then
            If e.KeyCode = Keys.Enter Then
                BtnOK_Click(sender, e)
            End If
            If e.KeyCode = Keys.Escape Then
                BtnNo_Click(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' StopScan is set to True before the click. Both modes end in BtnOK_Click, which returns OK or
    ''' Yes by _Ok. When called off the UI thread, Invoke runs the click on the form's thread.
    ''' </summary>
    Public Sub ScanStart(ByRef StopScan As Boolean)
        StopScan = True
        If _Ok Then
            If BtnOK.InvokeRequired Then
                Dim d As New ClickOKD(AddressOf ClickOKF)
                Me.Invoke(d)
            Else
                BtnOK_Click(Me.BtnOK, New EventArgs)
            End If
        Else
            If BtnYes.InvokeRequired Then
                Dim d As New ClickOKD(AddressOf ClickOKF)
                Me.Invoke(d)
            Else
                BtnOK_Click(Me.BtnOK, New EventArgs)
            End If
        End If
    End Sub

    Private Delegate Sub ClickOKD()
    Private Sub ClickOKF()
        BtnOK_Click(Me.BtnOK, New EventArgs)
    End Sub

    Private Sub CloseForm()
    End Sub
End Class
