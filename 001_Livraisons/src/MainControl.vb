''' <summary>
''' Main menu control that turns button clicks, and the F1 to F8 keys the host passes to
''' KeyDownMain, into one ButtonClicked event, with the button itself as sender. In its constructor
''' it subscribes to two General.Ds events. Connection state changes swap a picture box image
''' between open and closed. Update status strings show a progress bar that a timer moves until an
''' end status arrives. Load and Scan from IScanable do nothing here, and Button1 runs a data load
''' on the calling thread.
''' </summary>
Public Class MainControl
    Implements IScanable
    ''' <summary>
    ''' The host tells actions apart only by sender, since the event args carry nothing specific.
    ''' </summary>
    Event ButtonClicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Implements IScanable.ButtonClicked
    Private WithEvents TimCheckStrength As Timer
    Private WithEvents TimUpdate As New Timer

    Private Sub CheckAdapter()
        Dim ads As OpenNETCF.Net.AdapterCollection = OpenNETCF.Net.Networking.GetAdapters()

        Dim wifi As OpenNETCF.Net.Adapter
        wifi = Nothing
        If ads.Count > 0 Then
            Dim i As Integer
            For i = 0 To ads.Count - 1
                ' Only the first Ethernet-type adapter is examined, because Exit For ends the loop
                ' after it.
                If ads.Item(i).Type = OpenNETCF.Net.AdapterType.Ethernet Then
                    wifi = ads.Item(i)
                    If wifi.SignalStrengthInDecibels > 0 Then

                    Else

                    End If

                    Exit For

                End If
            Next
        End If

    End Sub
    Private Sub Btn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnPal.Click, BtnConsom.Click, BtnSortie.Click, BtnInvent.Click, BtnFus.Click, BtnAlim.Click, BtnCons.Click, BtnRetour.Click, BtnAsso.Click
        RaiseEvent ButtonClicked(sender, e)
    End Sub
    Private Sub MainControl_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

    End Sub
    Public Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load

    End Sub
    Public Sub Scan(ByVal Value As String) Implements IScanable.Scan

    End Sub
    Public Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain
        ' Eight keys map to eight buttons, and BtnSortie can only be clicked. The real button is
        ' passed as sender so the host sees the same sender as a click, and any other key is
        ' ignored.
        Select Case e.KeyCode
            Case Keys.F1
                Btn_Click(BtnPal, New EventArgs)
            Case Keys.F2
                Btn_Click(BtnAlim, New EventArgs)
            Case Keys.F3
                Btn_Click(BtnConsom, New EventArgs)
            Case Keys.F4
                Btn_Click(BtnCons, New EventArgs)
            Case Keys.F5
                Btn_Click(BtnFus, New EventArgs)
            Case Keys.F6
                Btn_Click(BtnRetour, New EventArgs)
            Case Keys.F7
                Btn_Click(BtnInvent, New EventArgs)
            Case Keys.F8
                Btn_Click(BtnAsso, New EventArgs)
        End Select

    End Sub
    Public Sub New()

        ' Cet appel de méthode est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        AddHandler General.Ds.connection_StateChange, AddressOf Con_StateChange
        AddHandler General.Ds.UpdateDone, AddressOf UpdateDone
    End Sub
    Private Delegate Sub ShowProgressD(ByVal Status As String)
    Private Sub UpdateDone(ByVal Status As String)
        ' ShowProgress changes controls and the timer, so a call from another thread is sent to
        ' the UI thread first.
        If Me.InvokeRequired Then
            Me.Invoke(New ShowProgressD(AddressOf ShowProgress), Status)
        Else
            ShowProgress(Status)
        End If
    End Sub
    Private Sub ShowProgress(ByVal Status As String)
        ' Any other status counts as in progress. For example, "Load" shows the bar, and further
        ' in-progress statuses change nothing while the bar stays visible.
        If Status = "EndLoad" Or Status = "EndSave" Then
            ProgressBar1.Visible = False
            If TimUpdate IsNot Nothing Then
                TimUpdate.Enabled = False
            End If
        Else
            If ProgressBar1.Visible = False Then
                ProgressBar1.Visible = True
                ProgressBar1.Value = 0
                ' The bar then advances 10 every 10 seconds through Advance.
                TimUpdate.Interval = 10000
                TimUpdate.Enabled = True
            End If
        End If
    End Sub
    Private Sub Con_StateChange(ByVal sender As Object, ByVal e As System.Data.StateChangeEventArgs)
        Try
            ' Open maps to image 0 and every other state maps to 1, and any exception from the
            ' Invoke is swallowed.
            If e.CurrentState = ConnectionState.Open Then

                PB.Invoke(New ChangeImageD(AddressOf ChangeImage), 0)
            Else


                PB.Invoke(New ChangeImageD(AddressOf ChangeImage), 1)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Delegate Sub ChangeImageD(ByVal no As Integer)
    Private Sub ChangeImage(ByVal no As Integer)
        If no = 0 Then
            PB.Image = My.Resources.ConnectionOpen
        Else
            PB.Image = My.Resources.ConnectionClosed
        End If
    End Sub
    Public Delegate Sub ChangeConD(ByVal no As Integer)
    Private Sub ChangeCon(ByVal no As Integer)
        If no = 0 Then
            PB.Image = My.Resources.ConnectionOpen
        Else

            PB.Image = My.Resources.ConnectionClosed
        End If
    End Sub
    Private Delegate Sub AdvancedD()
    Private Sub TimUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimUpdate.Tick
        Me.Invoke(New AdvancedD(AddressOf Advance))
    End Sub
    Private Sub Advance()
        ' The bar wraps only when the value exactly equals Maximum. With Maximum 100 it goes 0,
        ' 10, up to 100, then back to 0.
        If ProgressBar1.Value = ProgressBar1.Maximum Then
            ProgressBar1.Value = 0
        Else
            ProgressBar1.Value += 10

        End If
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If General.Ds.OpenConnection Then
            ' Loading stops a second load from starting. LoadData blocks this handler, so the wait
            ' cursor stays until it returns and EndLoad hides the bar.
            If General.Ds.Loading Then
                Message("Chargement en-cours !", True, Nothing, True)
            Else
                ShowProgress("Load")
                Cursor.Current = Cursors.WaitCursor
                General.Ds.LoadData(False, True)
                Cursor.Current = Cursors.Default
                ShowProgress("EndLoad")

            End If
        Else
            ' The connection's data source is added to the message.
            Message("LA CONNECTION EST FERMEE !" & General.Ds.ConSQL.DataSource, True, Nothing, True)

        End If
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' This starts an executable at the root path and passes it an image file name.
        Process.Start("\EFlash.exe", "Autoflash.img")
    End Sub
End Class
