''' <summary>
''' INVENTAIRE (F7): counts containers, location by location, into SPINVENTDET for the one open
''' inventory of SPINVENT.
''' </summary>
Public Class Inventaire : Implements IScanable

    Public Event ButtonClicked(ByVal sender As Object, ByVal e As System.EventArgs) Implements IScanable.ButtonClicked
    ''' <summary>
    ''' Lines shown in DG, newest first. Each count or re-count adds one line through AddLine, and
    ''' Load empties the table, so the list covers only the current visit.
    ''' </summary>
    Private TBCHANGELOC As DataTable
    ''' <summary>
    ''' Location that every container scan is counted into. It stays empty until a location is
    ''' scanned, and Load empties it again, so each visit must begin with a location.
    ''' </summary>
    Private _LockLoc As String = String.Empty

    Public Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain
        Inventaire_KeyDown(sender, e)
    End Sub

    Public Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load
        ' Clearing both the list and the location means a screen reopened from the menu asks for a
        ' location first, whatever the last visit left.
        TBCHANGELOC.Clear()
        _LockLoc = String.Empty
        LblStat.Text = "CODE LOCALISATION"
    End Sub

    Public Sub Scan(ByVal Value As String) Implements IScanable.Scan
        Try
            ' Nothing and "Cancel" (what the typed-code box opened by Keys.Right can return) end
            ' the scan without a message.
            If Value = Nothing Then Exit Sub
            If Value = "Cancel" Then Exit Sub
            Value = Value.ToUpper
            ' Exactly one row must be loaded in SPINVENT. With none or with several, every scan is
            ' refused before its code is looked at, whether it is a location or a container.
            If General.Ds.Tables("SPINVENT").Table.Rows.Count <> 1 Then
                General.Message("AUCUN INVENTAIRE OUVERT !", True, Nothing, True)
                Exit Sub
            End If
            ' The CB of that inventory goes unquoted into the filter below, so it is compared as a
            ' number; the same value is written to each new line.
            Dim CbInvent As String = General.Ds.Tables("SPINVENT").Table.Rows(0)("CB").ToString

            ' Eight digits are a container. A numeric code of any other length, and any code
            ' outside the location shapes below, ends in CODE NON RECONNU; V0001, for example, is
            ' refused here.
            If Value.Length = 8 And IsNumeric(Value) Then
                If _LockLoc = String.Empty Then
                    General.Message("SCANNEZ LA LOCALISATION AVANT LE CONTENANT !", True, Nothing, True)
                    Exit Sub
                End If
                ' The container's stock is reloaded before the lookup. ISNEW=0 keeps only rows
                ' loaded as stock and leaves out moves made on the terminal.
                General.Ds.RefreshStock(Value, "PALETTE")
                Dim Drs() As DataRow = General.Ds.Tables("SPLocStockTb").Table.Select("PALETTE='" & Value & "' AND ISNEW=0")
                If Drs.Length = 0 Then
                    General.Message("LE CONTENANT N'EST PAS RECONNU ! VEUILLEZ ACTUALISER !", True, Nothing, True)
                    Exit Sub
                End If
                Dim Det As DataTable = General.Ds.Tables("SPINVENTDET").Table
                Dim Counted() As DataRow = Det.Select("CBINVENT=" & CbInvent & " AND PALETTE='" & Value & "'")
                ' A container already counted in this inventory is not counted twice. No quantity
                ' is asked, only its location follows the current one, and the grid gets a line
                ' with the quantity stored on that line. Counted 10 at A01-001 and then scanned at
                ' A01-005, its single line ends at A01-005.
                If Counted.Length > 0 Then
                    ' Counted already in this inventory: only its location changes.
                    If General.IsNull(Counted(0)("LOC"), "").ToString <> _LockLoc Then
                        Counted(0)("LOC") = _LockLoc
                        Counted(0)("ISMODIFIED") = True
                        General.Ds.SaveDataRow(Counted(0), False)
                    End If
                    AddLine(Value, Counted(0)("QTE_UN_STOCK"))
                    Exit Sub
                End If
                ' The expected quantity is the sum over all the container's loaded rows, and a
                ' null sum becomes 0. It is also the default offered in the box, for example 10.
                Dim Stock As Decimal = CDec(General.IsNull(General.Ds.Tables("SPLocStockTb").Table.Compute("SUM(QTE_UN_STOCK)", "PALETTE='" & Value & "' AND ISNEW=0"), 0))
                Dim Qte As String
Reccom:
                Qte = General.ConvertLocal(General.InputBox("QUANTITE ?", Stock.ToString, Nothing, 0))
                If Qte = "Cancel" Then
                    Exit Sub
                ElseIf Qte = "" Or Not IsNumeric(Qte) Then
                    ' An empty or non-numeric answer asks again, and only Cancel leaves without
                    ' recording. Answering "", then "abc", then Cancel shows three boxes and
                    ' writes nothing.
                    GoTo Reccom
                End If
                Dim Dr As DataRow = Det.NewRow
                Dr("CBINVENT") = CbInvent
                Dr("ARTICLE") = Drs(0)("ARTICLE")
                Dr("PALETTE") = Value
                Dr("LOC") = _LockLoc
                Dr("QTE_UN_STOCK") = CDec(Qte)
                ' ECART is the counted quantity minus the expected one: 7 counted against 10 in
                ' stock gives -3.
                Dr("ECART") = CDec(Qte) - Stock
                Dr("ISNEW") = True
                Dr("ISMODIFIED") = False
                ' The row joins SPINVENTDET before it is saved, while the grid line is added only
                ' after the save, so a count that ends up deleted never shows in the list.
                Det.Rows.Add(Dr)
                General.Ds.SaveDataRow(Dr, False)
                ' A count the server refuses is deleted by SaveDataRow.
                If Dr.RowState <> DataRowState.Deleted And Dr.RowState <> DataRowState.Detached Then AddLine(Value, CDec(Qte))
            ElseIf ((Value.Length >= 7 And Value.Length <= 9) Or (Value.Length = 5 And Not Value.StartsWith("V"))) And Not IsNumeric(Value) Then
                ' Location codes as LOCALISATION reads them.
                If Value.Length = 7 And Not Value = "SHUTTLE" And Value.IndexOf("-") = -1 Then
                    ' A seven-character code without a dash counts as a location only when it is
                    ' SHUTTLE: ABCDEFG is refused and A01-001 is accepted. Codes of length 5, 8 or
                    ' 9 are taken as they are.
                    General.Message("CE N'EST PAS UN CODE LOCALISATION !", True, Nothing, True)
                    Exit Sub
                End If
                ' The new location replaces the last one for every container scanned after it;
                ' containers already counted keep the location they have.
                _LockLoc = Value
                LblStat.Text = Value & " : CONTENANT"
            Else
                General.Message("CODE NON RECONNU !", True, Nothing, True)
            End If
        Catch ex As Exception
            ' Any exception, whether from the refresh, the selects or the save, is shown as a
            ' message and the scan ends there.
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Qte is an Object because a re-count passes the stored cell as it is, while a new count
    ''' passes a Decimal. Inserting at 0 and selecting row 0 keeps the latest scan on top and
    ''' highlighted.
    ''' </summary>
    Private Sub AddLine(ByVal Palette As String, ByVal Qte As Object)
        Dim dr As DataRow = TBCHANGELOC.NewRow
        dr("PALETTE") = Palette
        dr("LOC") = _LockLoc
        dr("QTE") = Qte
        TBCHANGELOC.Rows.InsertAt(dr, 0)
        DG.Select(0)
    End Sub

    Private Sub Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSortie.Click
        RaiseEvent ButtonClicked(sender, e)
    End Sub

    ''' <summary>
    ''' Escape leaves through the same event as the exit button. Right lets a code be typed and
    ''' sends it through Scan like a read. Up and Down move the selection one row, stopping at the
    ''' first and last rows of TBCHANGELOC.
    ''' </summary>
    Private Sub Inventaire_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Btn_Click(BtnSortie, New System.EventArgs)
            Case Keys.Right
                Scan(General.InputBox("CODE BARRE ?", Nothing, Nothing, 0))
            Case Keys.Up
                If DG.CurrentRowIndex > 0 Then
                    Dim Indexsel As Integer = DG.CurrentRowIndex
                    DG.UnSelect(Indexsel)
                    DG.CurrentRowIndex = Indexsel - 1
                    DG.Select(DG.CurrentRowIndex)
                End If
            Case Keys.Down
                If DG.CurrentRowIndex < TBCHANGELOC.Rows.Count - 1 Then
                    Dim Indexsel As Integer = DG.CurrentRowIndex
                    DG.UnSelect(Indexsel)
                    DG.CurrentRowIndex = Indexsel + 1
                    DG.Select(DG.CurrentRowIndex)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The list table is created and bound to DG only here; Load just clears it, so the binding
    ''' lasts for the life of the screen.
    ''' </summary>
    Sub New()
        InitializeComponent()
        ' The table name matches the grid style's MappingName "CHANGELOC".
        TBCHANGELOC = New DataTable("CHANGELOC")
        TBCHANGELOC.Columns.Add(New DataColumn("PALETTE", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("LOC", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("QTE", GetType(Decimal)))
        DG.DataSource = TBCHANGELOC
    End Sub
End Class
