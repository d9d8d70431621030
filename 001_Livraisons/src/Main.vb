' Shows one screen control at a time in PnlMain and routes every key and barcode read to whichever
' screen is shown. Scanner reads are trimmed and pushed into the synchronized queue CBS on the
' scanner's event. A background thread started in the constructor drains that queue and uses
' Invoke so TreatScan runs on the UI thread, where the code goes to General.Inpt if set, otherwise
' to the current screen. Main_Load builds General.Ds and every screen once, shows MainC and only
' then creates the scanner. A confirmed close stops the thread, disposes the scanner and kills the
' process.
Imports OpenNETCF.Net
Imports MapKeyBoard
Imports Intermec.DataCollection
Imports System.Collections
Public Class Main

    ''' <summary>
    ''' Entry point: runs the message loop on the default My.Forms.Main instance.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(My.Forms.Main)
    End Sub
    Private Const SHFS_SHOWTASKBAR As Integer = 1
    Private Const SHFS_HIDETASKBAR As Integer = 2
    Private Const SHFS_SHOWSIPBUTTON As Integer = 4
    Private Const SHFS_HIDESIPBUTTON As Integer = 8
    Private Const SHFS_SHOWSTARTICON As Integer = 16
    Private Const SHFS_HIDESTARTICON As Integer = 32

#Region "Declarations"
    Private Const SW_HIDEWINDOW As Integer = 0
    Private Const SW_SHOWNORMAL As Integer = 1
    Private WithEvents MainC As MainControl
    Private WithEvents Pal As ChangeLoc
    Private WithEvents Alim As Alim
    Private WithEvents Cons As ConsDirecte
    Private WithEvents Consom As Consom
    Private WithEvents Invent As Inventaire
    Private WithEvents Fus As Fus
    Private WithEvents Retour As Retour
    Private WithEvents Asso As Asso


    ' The scanner's reads are queued on its thread and taken by TreatQueue's.
    Private CBS As Queue = Queue.Synchronized(New Queue)
    Friend WithEvents Scan As IntermecBarcodescanControl
    Private ThTreat As Threading.Thread
    ''' <summary>
    ''' Loop flag for TreatQueue; it is set to False only when a close is confirmed.
    ''' </summary>
    Private _ContinueTreat As Boolean = True
    ''' <summary>
    ''' While True, Scan_GoodReadEvent drops reads. It is handed to General.Messa.ScanStart on a
    ''' trigger press while a message is open, and reset to False on a trigger press when none is.
    ''' </summary>
    Private _StopScan As Boolean

    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOW As Integer = 1
    Private Const GW_CHILD As Integer = 5

    Public Declare Function FindWindow Lib "Coredll" (ByVal className As String, ByVal windowName As String) As IntPtr
    Public Declare Function ShowWindow Lib "Coredll" (ByVal hWnd As IntPtr, ByVal cmdShow As Integer) As Boolean
    Public Declare Function GetWindow Lib "Coredll" (ByVal hWnd As IntPtr, ByVal uCmd As Integer) As IntPtr

    ''' <summary>
    ''' Lets TreatQueue marshal each code onto the UI thread through Invoke.
    ''' </summary>
    Delegate Sub TreatScanDelegate(ByVal cb As String)
#End Region
#Region "Constructor & Destructor"
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The thread starts before the form loads, but CBS stays empty until CreateScan hooks the
        ' scanner events.
        ThTreat = New Threading.Thread(AddressOf TreatQueue)
        ThTreat.Start()
        General._Main = Me
        ' Unhandled exceptions are shown through General.Message, and if showing them throws, the
        ' application exits.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf HandleException
    End Sub
#End Region
    Private Sub HandleException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Try
            General.Message(CType(e.ExceptionObject, Exception).Message, True, Nothing, True)
        Catch ex As Exception
            Application.Exit()
        End Try
    End Sub

    Private Sub CreateScan()
        PnlMain.Height = Screen.PrimaryScreen.Bounds.Height - 28
        Cursor.Current = Cursors.WaitCursor
        ' If the scanner cannot be created, only a message is shown and Scan stays Nothing, so
        ' Main_Load tries again the next time it runs.
        Try
            Scan = New MapKeyBoard.IntermecBarcodescanControl
            AddHandler Scan.GoodReadEvent, AddressOf Scan_GoodReadEvent
            AddHandler Scan.ScanPressed, AddressOf Scan_ScanPressed
        Catch ex As Intermec.DataCollection.BarcodeReaderException
            MessageBox.Show(ex.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' On a trigger press while a General.Messa message is open, the press goes to that message and
    ''' the scan is cancelled.
    ''' </summary>
    Private Sub Scan_ScanPressed(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If Not General.Messa Is Nothing Then
            General.Messa.ScanStart(_StopScan)
            e.Cancel = True
        Else
            _StopScan = False
        End If
    End Sub

    Private Sub Scan_GoodReadEvent(ByVal sender As Object, ByVal bre As Intermec.DataCollection.BarcodeReadEventArgs)
        If _StopScan Then Exit Sub
        ' A null buffer becomes "", and surrounding spaces are removed, so "  ABC " is queued as
        ' "ABC". Empty strings are still queued, but TreatScan skips them.
        CBS.Enqueue(General.IsNull(bre.strDataBuffer, "").ToString.Trim)
    End Sub

    ''' <summary>
    ''' The panel holds at most one control, which must implement IScanable. If the requested
    ''' control is already shown, it is only reloaded with the parameters, and errors from that Load
    ''' are not caught. Otherwise the shown control is removed (it stays in its field for reuse),
    ''' and the new one is added, docked, loaded and focused.
    ''' </summary>
    Private Sub AddRemoveControl(ByVal Control As System.Windows.Forms.Control, ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String)
        If PnlMain.Controls.Count > 0 Then
            If Not PnlMain.Controls(0) Is Control Then
                PnlMain.Controls.Remove(PnlMain.Controls(0))
            Else
                CType(PnlMain.Controls(0), IScanable).Load(Param, Param1, Param2)
                Exit Sub
            End If
        End If
        PnlMain.Controls.Add(Control)
        PnlMain.Controls(0).Dock = DockStyle.Fill
        Try
            CType(PnlMain.Controls(0), IScanable).Load(Param, Param1, Param2)
        Catch ex As Exception
            General.Message(ex.Message, True, Nothing, True)
        End Try
        PnlMain.Controls(0).Focus()
    End Sub
    Private Sub Main_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' On Yes, the process is killed so that the aborted worker and any other threads cannot
        ' keep the application alive. On No, the close is cancelled.
        If General.Message("Etes vous certain(e) de vouloir quitter l'application ? ", False, Nothing, True) = Windows.Forms.DialogResult.Yes Then
            _ContinueTreat = False
            If Not ThTreat Is Nothing Then
                ThTreat.Abort()
                ThTreat = Nothing
            End If
            If Not Scan Is Nothing Then Scan.Dispose()
            Process.GetCurrentProcess.Kill()
        Else
            e.Cancel = True
        End If
    End Sub
    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The check on General.Ds makes setup run once, so each screen is built once and reused on
        ' every later switch.
        If General.Ds Is Nothing Then
            General.Ds = New DataLink(Me)
            General.Ds.LoadMac()
            MainC = New MainControl
            Pal = New ChangeLoc
            Alim = New Alim
            Consom = New Consom
            Cons = New ConsDirecte
            Invent = New Inventaire
            Fus = New Fus
            Retour = New Retour
            Asso = New Asso
            AddRemoveControl(MainC, Nothing, Nothing, Nothing)
            General.Ds.LoadData(True, False)
        End If
        If Scan Is Nothing Then CreateScan()

    End Sub
    Private Sub Main_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Escape first goes to the current screen, and only if that screen leaves Handled False
        ' does the panel return to MainC.
        If e.KeyCode = Keys.Escape Then
            CType(PnlMain.Controls(0), IScanable).KeyDownMain(sender, e)
            If Not e.Handled Then
                AddRemoveControl(MainC, Nothing, Nothing, Nothing)
            End If
        ElseIf e.Modifiers = Keys.Control And e.KeyCode = Keys.F4 Then
            Me.Close()
        Else
            ' Every other key goes to the shown screen and is marked handled, whatever the screen
            ' did with it.
            CType(PnlMain.Controls(0), IScanable).KeyDownMain(sender, e)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Keys go to Main_KeyDown before any control sees them, as on the terminal: here the focused
    ''' grid would take them for its cell editing, and buttons the arrows for focus moves.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' Returning True consumes the key even when the screen ignored it.
        Main_KeyDown(Me, New KeyEventArgs(keyData))
        Return True
    End Function
    ''' <summary>
    ''' One handler serves every screen. Buttons on MainC open the matching screen, and BtnSortie
    ''' there closes the form. On any other screen only BtnSortie acts, returning to MainC.
    ''' </summary>
    Private Sub MainC_ButtonClicked(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles MainC.ButtonClicked, Pal.ButtonClicked, Alim.ButtonClicked, Cons.ButtonClicked, Consom.ButtonClicked, Invent.ButtonClicked, Fus.ButtonClicked, Retour.ButtonClicked, Asso.ButtonClicked
        Dim ButtonP As Button = CType(Sender, Button)
        If ButtonP.Parent Is MainC Then
            Select Case ButtonP.Name
                Case "BtnPal"
                    AddRemoveControl(Pal, Nothing, Nothing, Nothing)
                Case "BtnAlim"
                    AddRemoveControl(Alim, Nothing, Nothing, Nothing)
                Case "BtnConsom"
                    AddRemoveControl(Consom, Nothing, Nothing, Nothing)
                Case "BtnCons"
                    AddRemoveControl(Cons, Nothing, Nothing, Nothing)
                Case "BtnFus"
                    AddRemoveControl(Fus, Nothing, Nothing, Nothing)
                Case "BtnInvent"
                    AddRemoveControl(Invent, Nothing, Nothing, Nothing)
                Case "BtnRetour"
                    AddRemoveControl(Retour, Nothing, Nothing, Nothing)
                Case "BtnAsso"
                    AddRemoveControl(Asso, Nothing, Nothing, Nothing)
                Case "BtnSortie"
                    Close()
            End Select
        Else
            Select Case ButtonP.Name
                Case "BtnSortie"
                    AddRemoveControl(MainC, Nothing, Nothing, Nothing)
            End Select
        End If
    End Sub

    Private Sub TreatQueue()
        While _ContinueTreat
            ' Invoke blocks until TreatScan finishes, so codes are handled one at a time in read
            ' order. When the queue is empty, the loop polls every millisecond.
            While CBS.Count > 0
                Dim cb As String
                cb = CBS.Dequeue
                Invoke(New TreatScanDelegate(AddressOf TreatScan), cb)
            End While
            System.Threading.Thread.Sleep(1)
        End While
    End Sub

    Public Sub TreatScan(ByVal cb As String)
        ' In Visual Basic, a string equals Nothing when it is empty, so blank reads are skipped
        ' here.
        If Not cb = Nothing Then
            ' When General.Inpt is set, it receives the code instead of the screen shown in
            ' PnlMain.
            If Not General.Inpt Is Nothing Then
                General.Inpt.Scan(cb)
            Else
                CType(PnlMain.Controls(0), IScanable).Scan(cb)
            End If
        End If
    End Sub

    Private Sub Scan_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Scan.TextChanged


    End Sub
End Class
