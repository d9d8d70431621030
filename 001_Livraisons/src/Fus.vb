' Scanner screen that merges stock: it moves a container's whole quantity into another container
' holding the same article, or moves an article's quantity from one V location to another. Scan
' sorts each barcode by its shape and advances a state kept across calls in DrSortie, _LockVitr
' and _ArtVitr, and InitSaisie clears that state after a completed move, most rejected scans, or
' exit. Each move adds two ISNEW, FUSION rows to the shared SPLocStockTb table, a positive one for
' the destination and a negative TERM one for the source, then zeroes and deletes the source row.
' Keys and grid taps feed back into Scan.
Imports System.Windows.Forms.TextBox
Imports OpenNETCF.Net.NetworkInformation
Imports System.Data.SqlClient

Public Class Fus
    Implements Livraisons.IScanable

    Private ValScan As Mess
    Private SqlCd As SqlClient.SqlCommand

    ''' <summary>
    ''' Rows shown in the grid during the container flow, one per stock row found, with columns
    ''' PALETTE, LOC and QTE built in New.
    ''' </summary>
    Private TBCHANGELOC As DataTable           'Table de sortie

    ''' <summary>
    ''' Articles and quantities found at the locked V location, shown in the grid and indexed by
    ''' DG_MouseDown when a row is tapped.
    ''' </summary>
    Private TBAJUST As DataTable           'Table de sortie

    Public Event ButtonClicked(ByVal sender As Object, ByVal e As System.EventArgs) Implements IScanable.ButtonClicked

    ''' <summary>
    ''' V location scanned first. While it is non-empty, an article scan records _ArtVitr instead of
    ''' asking for a container, and the next V scan completes the transfer.
    ''' </summary>
    Private _LockVitr As String
    Private _LockEnc As String
    ''' <summary>
    ''' Together with _LockVitr, this decides whether the next V scan starts a transfer (both set)
    ''' or locks a new source location.
    ''' </summary>
    Private _ArtVitr As String          'Article entré

    Private Drs() As DataRow            'Lignes de stock
    ''' <summary>
    ''' Container row chosen to be emptied. It persists between Scan calls until InitSaisie clears
    ''' it, and it is tested for Detached in case Ds removed it.
    ''' </summary>
    Private DrSortie As DataRow         'Ligne de sortie

    ''' <summary>
    ''' Lets the host forward key presses to the same handler the form uses for its own KeyDown.
    ''' </summary>
    Public Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain
        Palette_KeyDown(sender, e)
    End Sub

    ''' <summary>
    ''' Resets the prompt only. The scan state is left as it is, since only InitSaisie clears it.
    ''' </summary>
    Public Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load
        LblStat.Text = "CODE CONTENANT A DETRUIRE"
        _LockEnc = String.Empty
    End Sub

    Public Sub Scan(ByVal Value As String) Implements IScanable.Scan
        Try
            Dim RefreshTried As Boolean

            ' In VB, comparing a String with Nothing using = is also true for an empty string, so
            ' empty input stops here as well.
            If Value = Nothing Then Exit Sub
            If Value = "Cancel" Then Exit Sub
            Value = Value.ToUpper
            ' VB And binds tighter than Or, so this reads (4 digits) Or (7 characters, not
            ' numeric, no dash, not SHUTTLE). An 8-digit code or a 5-character V code falls to the
            ' branches below.
            If Value.Length = 4 And IsNumeric(Value) Or Value.Length = 7 And Not IsNumeric(Value) And Value.IndexOf("-") = -1 And Value <> "SHUTTLE" Then 'Scan bac
                ' A 4-digit bac code is first mapped through SPBACSTOCK to its article; a
                ' 7-character code is taken as the article itself.
                If Value.Length = 4 And IsNumeric(Value) Then 'Scan bac
                    Drs = Ds.Tables("SPBACSTOCK").Table.Select("CB='" & Value & "'")
                    If Drs.Count = 0 Then
                        General.Message("LE BAC N'EST PAS RECONNU!", True, Nothing, True)
                        InitSaisie()
                        Exit Sub
                    End If
                    Drs = Ds.Tables("ARTICLE").Table.Select("ARTICLE='" & Drs(0)("ARTICLE").ToString.Replace("'", "''") & "'")
                Else
                    Drs = Ds.Tables("ARTICLE").Table.Select("ARTICLE='" & Value.Replace("'", "''") & "'")
                End If

                If Drs.Count = 0 Then
                    General.Message("L'ARTICLE N'EST PAS RECONNU!", True, Nothing, True)
                    InitSaisie()
                    Exit Sub
                End If
                Dim ArtBac As String = Drs(0)("ARTICLE").ToString
                ' Reloads the article's stock and lists the committed rows (ISNEW=0) in ascending
                ' QTE_UN_STOCK order, so the grid selects the smallest quantity first. If nothing
                ' is found for a 4-digit code and refreshing by that code returns True, it retries
                ' once; otherwise it falls through to the no-stock message.
                Do
                    Ds.RefreshStock(ArtBac, "ARTICLE")
                    Drs = Ds.Tables("SPLocStockTb").Table.Select("ARTICLE='" & ArtBac.Replace("'", "''") & "' AND ISNEW=0", "QTE_UN_STOCK")
                    If Drs.Length > 0 Then
                        TBCHANGELOC.Rows.Clear()
                        Dim i As Integer
                        For i = 0 To Drs.Length - 1
                            Dim DrNew As DataRow
                            DrNew = TBCHANGELOC.NewRow
                            DrNew("LOC") = Drs(i)("LOC")
                            DrNew("QTE") = Drs(i)("QTE_UN_STOCK")
                            DrNew("PALETTE") = Drs(i)("PALETTE")
                            TBCHANGELOC.Rows.Add(DrNew)
                        Next
                        DG.DataSource = TBCHANGELOC
                        DG.Select(0)
                        GoTo Fin
                    End If
                    If Ds.RefreshStock(Value, "PALETTE") Then
                        If RefreshTried = False AndAlso Value.Length = 4 Then
                            RefreshTried = True
                            Continue Do
                        End If
                    End If
                    Exit Do
                Loop
                General.Message("PAS DE STOCK ! VEUILLEZ ACTUALISER !", True, Nothing, True)
                InitSaisie()
                Exit Sub
Fin:
                ' Without a locked V location, the flow continues by asking for a container. With
                ' one, the article is kept as _ArtVitr so the next V scan can move it.
                If _LockVitr = Nothing Then
                    LblStat.Text = Drs(0)("ARTICLE") + ControlChars.NewLine + "CODE CONTENANT ?"
                Else
                    _ArtVitr = CStr(Drs(0)("ARTICLE"))
                    LblStat.Text = Drs(0)("ARTICLE") + ControlChars.NewLine + "CODE LOCALISATION ?"
                End If
                ' Cleared so later branches never reuse these article rows.
                Drs = Nothing
            ElseIf Value.Length = 8 And IsNumeric(Value) Then   'Scan Contenant
                ' Reloads the container before looking it up, so the test below sees current stock
                ' rather than an earlier load.
                Ds.RefreshStock(Value, "PALETTE")
                Drs = Ds.Tables("SPLocStockTb").Table.Select("PALETTE='" & Value & "' AND ISNEW=0")
                If Drs.Count = 0 Then
                    General.Message("LE CONTENANT " & Value & " N'EXISTE PAS !", True, Nothing, True)
                    InitSaisie()
                    Exit Sub
                End If
                ' The first container scanned is the one emptied; the second must hold the same
                ' article. The same container again (its row refreshed, or the same row) stays the
                ' one emptied.
                If DrSortie Is Nothing OrElse DrSortie.RowState = DataRowState.Detached OrElse Drs(0) Is DrSortie Then
                    TBCHANGELOC.Rows.Clear()
                    Dim i As Integer
                    For i = 0 To Drs.Length - 1
                        Dim DrNew As DataRow
                        DrNew = TBCHANGELOC.NewRow
                        DrNew("LOC") = Drs(i)("LOC")
                        DrNew("QTE") = Drs(i)("QTE_UN_STOCK")
                        DrNew("PALETTE") = Drs(i)("PALETTE")
                        TBCHANGELOC.Rows.Add(DrNew)
                    Next
                    ' The grid already has TBCHANGELOC bound from New or InitSaisie, so refilling
                    ' the table is enough for it to show the container's rows.
                    DG.Select(0)
                    LblStat.Text = Drs(0)("ARTICLE") + "STOCK : " + CInt(Drs(0)("QTE_UN_STOCK")).ToString + ControlChars.NewLine + "CODE CONTENANT A REMPLIR ?"
                    DrSortie = Drs(0)
                Else
                    ' Mixing articles is refused, and the whole sequence restarts from the
                    ' container to empty.
                    If Drs(0)("ARTICLE") <> DrSortie("ARTICLE") Then
                        General.Message("L'ARTICLE NE CORRESPOND PAS !", True, Nothing, True)
                        InitSaisie()
                    Else
                        ' Lifts the column's read-only flag so that FUSION can be written on the
                        ' new rows.
                        Ds.Tables("SPLocStockTb").Table.Columns("FUSION").ReadOnly = False
                        Dim DrNew As DataRow
                        ' Destination row: it carries the source quantity to the scanned container
                        ' at its own location. For example, if the source holds 8 and the target
                        ' 12, this row adds 8.
                        DrNew = Ds.Tables("SPLocStockTb").Table.NewRow
                        DrNew("PALETTE") = Value
                        DrNew("ISNEW") = True
                        DrNew("LOC") = Drs(0)("LOC")
                        DrNew("QTE_UN_STOCK") = DrSortie("QTE_UN_STOCK")
                        DrNew("ARTICLE") = Drs(0)("ARTICLE")
                        DrNew("TERM") = False
                        DrNew("FUSION") = True
                        Ds.Tables("SPLocStockTb").Table.Rows.Add(DrNew)
                        Ds.SaveDataRow(DrNew, False)
                        ' Source row: the same quantity, negated (-8 in the example), marked TERM
                        ' for the emptied container at its location.
                        DrNew = Ds.Tables("SPLocStockTb").Table.NewRow
                        DrNew("PALETTE") = DrSortie("PALETTE")
                        DrNew("ISNEW") = True
                        DrNew("LOC") = DrSortie("LOC")
                        DrNew("QTE_UN_STOCK") = -DrSortie("QTE_UN_STOCK")
                        DrNew("ARTICLE") = DrSortie("ARTICLE")
                        DrNew("TERM") = True
                        DrNew("FUSION") = True
                        Ds.Tables("SPLocStockTb").Table.Rows.Add(DrNew)
                        Ds.SaveDataRow(DrNew, False)
                        ' Computed before the source is zeroed. In the example, 12 + 8 gives the
                        ' message quantity 20.
                        Dim Msg As String = CInt(Drs(0)("QTE_UN_STOCK") + DrSortie("QTE_UN_STOCK")).ToString
                        ' Zeroed before Delete so that the deleted row's last value is 0 when it
                        ' is saved.
                        DrSortie("QTE_UN_STOCK") = 0
                        DrSortie.Delete()
                        Ds.SaveDataRow(DrSortie, True)
                        General.Message("NOUVEAU STOCK " & Value & ControlChars.NewLine & Msg, True, Nothing, True)
                        InitSaisie()
                    End If

                End If

            ElseIf Value.Length = 5 And Value.StartsWith("V") Then
                ' Third step of the V transfer: the source location and article are both known, so
                ' the current scan is the destination location.
                If _LockVitr <> Nothing And _ArtVitr <> Nothing Then  'Gestion retour caristes
                    Dim LocRefreshTried As Boolean
                    ' Looks for the article's committed row at the source location. When none is
                    ' found and a further RefreshStock returns True, the search is repeated once
                    ' before giving up.
                    Do
                        Ds.RefreshStock(_LockVitr, "LOC")
                        Drs = Ds.Tables("SPLocStockTb").Table.Select("LOC='" & _LockVitr & "' AND ARTICLE='" & _ArtVitr.Replace("'", "''") & "' AND ISNEW=0")
                        If Drs.Count = 0 Then
                            If Ds.RefreshStock(_LockVitr, "LOC") Then
                                If LocRefreshTried = False Then
                                    LocRefreshTried = True
                                    Continue Do
                                End If
                            End If
                            General.Message("LE CONTENANT " & Value & " N'EXISTE PAS !", True, Nothing, True)
                            InitSaisie()
                            Exit Sub
                        End If
                        Exit Do
                    Loop
                    DrSortie = Drs(0)
                    Ds.Tables("SPLocStockTb").Table.Columns("FUSION").ReadOnly = False

                    Dim DrNew As DataRow
                    DrNew = Ds.Tables("SPLocStockTb").Table.NewRow
                    ' V-location moves use the fixed container name VITRAGE on both rows. The
                    ' positive row goes to the scanned location and the negative one to _LockVitr,
                    ' mirroring the container merge.
                    DrNew("PALETTE") = "VITRAGE"
                    DrNew("ISNEW") = True
                    DrNew("LOC") = Value
                    DrNew("QTE_UN_STOCK") = DrSortie("QTE_UN_STOCK")
                    DrNew("ARTICLE") = Drs(0)("ARTICLE")
                    DrNew("TERM") = False
                    DrNew("FUSION") = True
                    Ds.Tables("SPLocStockTb").Table.Rows.Add(DrNew)
                    Ds.SaveDataRow(DrNew, False)
                    DrNew = Ds.Tables("SPLocStockTb").Table.NewRow
                    DrNew("PALETTE") = "VITRAGE"
                    DrNew("ISNEW") = True
                    DrNew("LOC") = _LockVitr
                    DrNew("QTE_UN_STOCK") = -DrSortie("QTE_UN_STOCK")
                    DrNew("ARTICLE") = DrSortie("ARTICLE")
                    DrNew("TERM") = True
                    DrNew("FUSION") = True
                    Ds.Tables("SPLocStockTb").Table.Rows.Add(DrNew)
                    Ds.SaveDataRow(DrNew, False)
                    DrSortie("QTE_UN_STOCK") = 0
                    DrSortie.Delete()
                    Ds.SaveDataRow(DrSortie, True)
                    ' Reloads the destination location so that its new quantity is present in Ds.
                    Ds.RefreshStock(Value, "LOC")
                    InitSaisie()
                Else
                    ' First V scan: this location is locked as the source, and its articles are
                    ' listed for the next step, either a scan or a tap on a row.
                    _LockVitr = Value
                    LblStat.Text = "CODE ARTICLE ?"
                    Ds.RefreshStock(Value, "LOC")
                    Drs = Ds.Tables("SPLocStockTb").Table.Select("LOC='" & Value.Replace("'", "''") & "' AND ISNEW=0", "QTE_UN_STOCK")
                    If Drs.Length > 0 Then
                        TBAJUST.Rows.Clear()
                        Dim i As Integer
                        For i = 0 To Drs.Length - 1
                            Dim DrNew As DataRow
                            DrNew = TBAJUST.NewRow
                            DrNew("ARTICLE") = Drs(i)("ARTICLE")
                            DrNew("QTE") = Drs(i)("QTE_UN_STOCK")
                            TBAJUST.Rows.Add(DrNew)
                        Next
                        DG.DataSource = TBAJUST
                        DG.Select(0)
                    End If
                End If
            Else
                ' An unknown shape leaves the current state untouched, so the operator can rescan
                ' the expected code.
                General.Message("CODE NON RECONNU !", True, Nothing, True)
                Exit Sub
            End If
        Catch ex As Exception
            ' Any exception is only reported. InitSaisie is not called here, so the sequence
            ' resumes from its current step.
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns to the first step: it forgets the locked location, article and source container,
    ''' empties the container table and rebinds the grid to it.
    ''' </summary>
    Private Sub InitSaisie()    'Initialisation des données
        _LockVitr = Nothing
        _ArtVitr = Nothing
        DrSortie = Nothing
        Drs = Nothing
        TBCHANGELOC.Clear()
        DG.DataSource = TBCHANGELOC
        LblStat.Text = "CODE CONTENANT A DETRUIRE"
    End Sub

    ''' <summary>
    ''' Returns Def for Nothing or empty input and -1 for "Cancel". Otherwise it swaps the decimal
    ''' separator to match the current culture: with a comma culture, "3.5" becomes "3,5" and gives
    ''' 3.5. If the parse fails, the message is shown and Def is still returned.
    ''' </summary>
    Private Function ConvertDecimal(ByVal Value As String, ByVal Def As Decimal) As Decimal
        ConvertDecimal = Def
        If Value = Nothing Then Exit Function
        Try
            If Value = "Cancel" Then
                ConvertDecimal = -1
                Exit Function
            End If
            If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                ConvertDecimal = CDec(Value.Replace(".", ",").Trim)
            Else
                ConvertDecimal = CDec(Value.Replace(",", "."))
            End If
        Catch ex As Exception
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Function
    ''' <summary>
    ''' Clears the scan state before raising ButtonClicked, so the screen is reset before the host
    ''' reacts to the exit.
    ''' </summary>
    Private Sub Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSortie.Click
        If sender Is BtnSortie Then
            InitSaisie()
            RaiseEvent ButtonClicked(sender, e)
        End If
    End Sub
    Private Sub Palette_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Btn_Click(BtnSortie, New System.EventArgs)
            Case Keys.Right
                ' Manual entry: typed text follows the same classification as a scanned barcode.
                Scan(General.InputBox("CODE BARRE ?", Nothing, Nothing, 0))
            Case Keys.Up 'Ligne prèc
                Dim i As Integer
                ' Moves the selection up one row and stops at the first row.
                If DG.CurrentRowIndex > 0 Then
                    i = DG.CurrentRowIndex
                    DG.UnSelect(i)
                    DG.CurrentRowIndex = i - 1
                    DG.Select(DG.CurrentRowIndex)
                End If
            Case Keys.Down 'Ligne suivante
                Dim i As Integer
                ' The bound is taken from whichever table the grid currently shows, either
                ' TBCHANGELOC or TBAJUST.
                If DG.CurrentRowIndex < CType(DG.DataSource, DataTable).Rows.Count - 1 Then
                    i = DG.CurrentRowIndex
                    DG.UnSelect(i)
                    DG.CurrentRowIndex = i + 1
                    DG.Select(DG.CurrentRowIndex)
                End If
            Case Keys.Delete 'Suppression 
        End Select
    End Sub

    ''' <summary>
    ''' Builds the two in-memory grid tables once. Later scans only clear and refill their rows.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        TBCHANGELOC = New DataTable("CHANGELOC")
        TBCHANGELOC.Columns.Add(New DataColumn("PALETTE", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("LOC", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("QTE", GetType(Decimal)))

        DG.DataSource = TBCHANGELOC

        ' Article list for a locked V location. It has no PALETTE or LOC columns because the
        ' location is already known.
        TBAJUST = New DataTable("ART")
        TBAJUST.Columns.Add(New DataColumn("ARTICLE", GetType(String)))
        TBAJUST.Columns.Add(New DataColumn("QTE", GetType(Decimal)))
    End Sub

    ''' <summary>
    ''' While a V location is locked, tapping a listed article asks for confirmation showing its
    ''' DESIGNATION from the ARTICLE table. A Yes answer passes the code to Scan, as if it had been
    ''' scanned.
    ''' </summary>
    Private Sub DG_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DG.MouseDown
        If _LockVitr <> Nothing Then
            Dim RowNum As Integer = DG.HitTest(e.X, e.Y).Row
            ' The hit test returns -1 outside any row, and that value fails this range check.
            If RowNum >= 0 And RowNum < TBAJUST.Rows.Count Then
                Dim Art As String = CStr(TBAJUST.Rows(RowNum)("ARTICLE"))
                If General.Message(Art & ControlChars.NewLine & CStr(Ds.Tables("ARTICLE").Table.Select("ARTICLE='" & Art.Replace("'", "''") & "'")(0)("DESIGNATION")), False, Nothing, True) = DialogResult.Yes Then
                    Scan(Art)
                End If
            End If
        End If
    End Sub

End Class
