' Drives a handheld loading screen that takes the operator through three grid levels: open orders,
' then the containers or CMRs of the chosen order, then the packages loaded into the chosen
' container. The DrSech, DrCont and DrSechLg property setters hold the navigation. Each stores its
' selection, derives CBET, PIEC, ID or CONTAIN, and calls LoadEt, LoadCont or LoadLg to rebind the
' single grid DG to the matching DataView. Scan, the keys and the buttons tell the current level
' by which view DG.DataSource is. Scanning an 8-digit package code checks the stock movement and
' the order lines, marks the movement LIVR and adds a GCLG_PALETTE line, while each refusal or
' exception is written to SPERRLIVR with the order, container and code.
Imports System.Data.SqlClient
''' <summary>
''' Cette version gere le passage par cmr ou container
''' </summary>
Public Class Livraison
    Inherits System.Windows.Forms.UserControl
    Implements IScanable
    Private SqlCd As SqlClient.SqlCommand
    ''' <summary>
    ''' DvSech lists open orders, DvCont the unsealed containers of the order and DvSechLg the
    ''' package lines of the container. Each is rebuilt by LoadEt, LoadCont or LoadLg, and
    ''' DG.DataSource is compared by reference against them to know the current level.
    ''' </summary>
    Private DvSech, DvCont, DvSechLg, DvMvt As System.Data.DataView
    ''' <summary>
    ''' Backing fields of the DrSech, DrCont and DrSechLg properties. Assigning these fields
    ''' directly skips the reloads the setters perform.
    ''' </summary>
    Private _DrSech, _DrCont, _DrSechLg As System.Data.DataRowView
    Private SqlSech As SqlClient.SqlDataAdapter
    Private SqlPal As SqlClient.SqlDataAdapter
    Private SqlSechLg As SqlClient.SqlDataAdapter
    Private SqlCont As SqlClient.SqlDataAdapter
    Private SqlMvt As SqlClient.SqlDataAdapter
    Public Event ButtonClicked(ByVal sender As Object, ByVal e As System.EventArgs) Implements IScanable.ButtonClicked
    Private _FromRecep As Boolean
    ''' <summary>
    ''' _LockAsk and _LockAskArt remember that the operator already agreed to go on past a reached
    ''' quantity or past an article not in the order. Both share _LockAskArticle, so a later lock on
    ''' another article replaces the remembered one. All three are cleared when an order is chosen
    ''' or the container list reloads.
    ''' </summary>
    Private _LockAsk, _LockAskArt As Boolean, _LockAskArticle As String
    ''' <summary>
    ''' CBET, PIEC and ID come from the selected order row. Clearing the order assigns Nothing,
    ''' which leaves CBET at 0, so filters built from it then match order 0.
    ''' </summary>
    Private CBET As Integer
    Private PIEC As String
    Private ID As String
    ''' <summary>
    ''' Name of the selected container, used in every GCLG_PALETTE filter and in the SPERRLIVR error
    ''' rows.
    ''' </summary>
    Private CONTAIN As String
    ''' <summary>
    ''' Quality code of the last package added to the current container. LoadLg resets it, so the
    ''' first package of a container never raises the new-quality warning.
    ''' </summary>
    Private Qual As String

    ''' <summary>
    ''' Hands the host's key presses to the same handler as the control's own KeyDown.
    ''' </summary>
    Public Overloads Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain
        Palette_KeyDown(sender, e)
    End Sub

    ''' <summary>
    ''' The parameters are ignored. Assigning Nothing to DrSech runs LoadEt, so the control starts
    ''' on the open order list.
    ''' </summary>
    Public Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load
        DrSech = Nothing
        Panel1.Height = BtnSortie.Height + 6
    End Sub

    ''' <summary>
    ''' Dispatches a scanned code by its length: eight digits are a package scanned into the current
    ''' container, seven characters are an order number, and anything else is refused. Any exception
    ''' ends in the outer Catch, where it is logged in SPERRLIVR and shown.
    ''' </summary>
    Public Sub Scan(ByVal Value As String) Implements IScanable.Scan
        Try

            ' Scans are handled only while General.Inpt is Nothing; otherwise the code is dropped
            ' without a message.
            If General.Inpt Is Nothing Then

                If Value = Nothing Then Exit Sub
                If Value = "Cancel" Then Exit Sub
                Value = Value.ToUpper

                ' A package is accepted only at the line level, that is, when DG shows neither the
                ' order list nor the container list.
                If Value.Length = 8 And IsNumeric(Value) Then

                    If Me.DG.DataSource Is Me.DvSech Then
                        General.Message("VOUS DEVEZ SELECTIONNER UNE COMMANDE !", True, Nothing, True)
                    ElseIf Me.DG.DataSource Is Me.DvCont Then
                        General.Message("VOUS DEVEZ SELECTIONNER UN CONTAINER/CAMION !", True, Nothing, True)
                    Else
                        ' A red delete button arms delete mode: this scan takes the package off
                        ' instead of adding it. The button goes back to BlanchedAlmond after this
                        ' one scan, whether the package was found or not.
                        If Me.BtnSuppr.BackColor = Color.Red Then
                            ' Matches on PALETTE alone, so every GCLG_PALETTE row of that package
                            ' is marked, whatever its order or container.
                            Dim RowPals As DataRow() = General.Ds.Tables("GCLG_PALETTE").Table.Select("PALETTE='" & Value & "'")
                            If RowPals.Count > 0 Then
                                ' Keeps reading General._Loc until it returns something, and that
                                ' value becomes the row's LOC.
                                Do
                                    Value = General._Loc
                                Loop While Value = Nothing
                                Dim I As Integer
                                Dim Row As System.Data.DataRow
                                For I = 0 To RowPals.Count - 1
                                    Row = RowPals(I)
                                    ' The columns are made writable before being assigned. Setting
                                    ' SUPPRIMER to true is what the ISNULL(SUPPRIMER,0)=0 filters
                                    ' of the views and totals exclude.
                                    Row.Table.Columns("SUPPRIMER").ReadOnly = False
                                    Row.Table.Columns("LOC").ReadOnly = False
                                    Row.Table.Columns("MOD").ReadOnly = False
                                    Row.Item("SUPPRIMER") = True
                                    Row.Item("LOC") = Value
                                    Row.Item("MOD") = False
                                    General.Ds.SaveDataRow(Row, True)
                                Next
                                ' Refreshes the status text: the order number, then the count and
                                ' total quantity of the container's remaining lines, then the
                                ' total weight. Sums go through General.IsNull with 0 and print
                                ' with three decimals, so lines of 1.5, 2 and 0.25 show N:3
                                ' Q:3.750.
                                LblStat.Text = PIEC & " N:" & General.Ds.Tables("GCLG_PALETTE").Table.Select("ISNULL(SUPPRIMER,0)=0" & " AND SPCONTAINER='" & CONTAIN & "' AND CBET=" & CBET.ToString).Count.ToString & " Q:" & CType(General.IsNull(General.Ds.Tables("GCLG_PALETTE").Table.Compute("SUM(QTE_UN_STOCK)", "ISNULL(SUPPRIMER,0)=0" & " AND SPCONTAINER='" & CONTAIN & "' AND CBET=" & CBET.ToString), 0.0), Decimal).ToString("0.000")
                                LblStat.Text &= vbCrLf & " POIDS:" & CType(General.IsNull(General.Ds.Tables("GCLG_PALETTE").Table.Compute("SUM(POIDS)", "ISNULL(SUPPRIMER,0)=0" & " AND SPCONTAINER='" & CONTAIN & "' AND CBET=" & CBET.ToString), 0.0), Decimal).ToString("0.000")
                            Else
                                General.Message("LA PALETTE N'EST PAS EN LIVRAISON !", True, Nothing, True)
                                ' Every refusal writes a SPERRLIVR row with the order, container,
                                ' message, scanned code, operator and time, adds it to the table
                                ' and saves it at once.
                                Dim Row As System.Data.DataRow = General.Ds.Tables("SPERRLIVR").Table.NewRow
                                Row("CBET") = CBET
                                Row("CONTAINEUR") = CONTAIN
                                Row.Item("MESS") = "LA PALETTE N'EST PAS EN LIVRAISON !"
                                Row.Item("PALETTE") = Value
                                Row.Item("USCREATION") = General.Ds.Personnel
                                Row.Item("DTCREATION") = Now
                                General.Ds.Tables("SPERRLIVR").Table.Rows.Add(Row)
                                General.Ds.SaveDataRow(Row, True)
                            End If
                            Me.BtnSuppr.BackColor = Color.BlanchedAlmond
                            Exit Sub
                        End If

                        ' The package must have exactly one stock movement row. When none is in
                        ' memory, the stock is refreshed for that package and the lookup runs once
                        ' more.
                        Dim DrsMvt As DataRow() = General.Ds.Tables("GSMVT").Table.Select("PALETTE='" & Value & "'")
                        If DrsMvt.Length = 0 Then
                            'tentative d'actualisation du stock
                            General.Ds.RefreshStock(Value, "PALETTE")
                            DrsMvt = General.Ds.Tables("GSMVT").Table.Select("PALETTE='" & Value & "'")
                        End If
                        If DrsMvt.Length = 0 Then
                            General.Message("PAQUET NON RECONNU !" & vbCrLf & "SOIT LE PAQUET N'EST PAS CHARGE, ACTUALISEZ", True, Nothing, True)
                            Dim Row As System.Data.DataRow = General.Ds.Tables("SPERRLIVR").Table.NewRow
                            Row("CBET") = CBET
                            Row("CONTAINEUR") = CONTAIN
                            Row.Item("MESS") = "PAQUET NON RECONNU !" & vbCrLf & "SOIT LE PAQUET N'EST PAS CHARGE, ACTUALISEZ"
                            Row.Item("PALETTE") = Value
                            Row.Item("USCREATION") = General.Ds.Personnel
                            Row.Item("DTCREATION") = Now
                            General.Ds.Tables("SPERRLIVR").Table.Rows.Add(Row)
                            General.Ds.SaveDataRow(Row, True)
                            General.Message("ENLEVEZ LE PAQUET " & Value & " !", True, Nothing, True)
                        ElseIf DrsMvt.Length > 1 Then
                            General.Message("LE PAQUET N'EST PAS TRIE !", True, Nothing, True)
                            Dim Row As System.Data.DataRow = General.Ds.Tables("SPERRLIVR").Table.NewRow
                            Row("CBET") = CBET
                            Row("CONTAINEUR") = CONTAIN
                            Row.Item("MESS") = "LE PAQUET N'EST PAS TRIE !"
                            Row.Item("PALETTE") = Value
                            Row.Item("USCREATION") = General.Ds.Personnel
                            Row.Item("DTCREATION") = Now
                            General.Ds.Tables("SPERRLIVR").Table.Rows.Add(Row)
                            General.Ds.SaveDataRow(Row, True)
                            General.Message("ENLEVEZ LE PAQUET " & Value & " !", True, Nothing, True)
                        Else
                            Dim RowMvt As DataRow = DrsMvt(0)
                            ' An existing line for this package blocks the scan unless that line
                            ' was marked SUPPRIMER; the filter is on PALETTE only, so a line in
                            ' any order counts. A deleted line is removed first so the package can
                            ' be loaded again.
                            If General.Ds.Tables("GCLG_PALETTE").Table.Select("PALETTE='" & Value & "'").Count > 0 Then
                                Dim Rows As DataRow() = General.Ds.Tables("GCLG_PALETTE").Table.Select("PALETTE='" & Value & "'")
                                If General.IsNull(Rows(0).Item("SUPPRIMER"), False) Then
                                    Rows(0).Delete()
                                    General.Ds.SaveDataRow(Rows(0), True)
                                Else
                                    General.Message("PAQUET DEJA EN LIVRAISON " & Value & " !", True, Nothing, True)
                                    Dim Row As System.Data.DataRow = General.Ds.Tables("SPERRLIVR").Table.NewRow
                                    Row("CBET") = CBET
                                    Row("CONTAINEUR") = CONTAIN
                                    Row.Item("MESS") = "PAQUET DEJA EN LIVRAISON " & Value & " !"
                                    Row.Item("PALETTE") = Value
                                    Row.Item("USCREATION") = General.Ds.Personnel
                                    Row.Item("DTCREATION") = Now
                                    General.Ds.Tables("SPERRLIVR").Table.Rows.Add(Row)
                                    General.Ds.SaveDataRow(Row, True)
                                    Exit Sub
                                End If
                            End If

                            Dim RowScanLg As DataRow = Nothing
                            ' Picks the order line for the package's article. The first choice is
                            ' a line with RESTE above 0. If the article is in the order but no
                            ' line has RESTE above 0, the ordered quantity is reached. If the
                            ' article is absent, it is not ordered.
                            If General.Ds.Tables("SCANLG").Table.Select("ARTICLE='" + RowMvt.Item("ARTICLE") + "' AND CBET=" + CBET.ToString + " AND RESTE>0").Count > 0 Then
                                RowScanLg = General.Ds.Tables("SCANLG").Table.Select("ARTICLE='" + RowMvt.Item("ARTICLE") + "' AND CBET=" + CBET.ToString + " AND RESTE>0")(0)
                            ElseIf General.Ds.Tables("SCANLG").Table.Select("ARTICLE='" + RowMvt.Item("ARTICLE") + "' AND CBET=" + CBET.ToString).Count > 0 Then
                                ' The question is skipped once the operator said yes for this same
                                ' article. A no keeps the SPERRLIVR row, asks for the package to
                                ' be removed and leaves the movement untouched.
                                If _LockAsk = False Or General.IsNull(_LockAskArticle, "") <> RowMvt.Item("ARTICLE") Then
                                    Dim Row As System.Data.DataRow = General.Ds.Tables("SPERRLIVR").Table.NewRow
                                    Row("CBET") = CBET
                                    Row("CONTAINEUR") = CONTAIN
                                    Row.Item("MESS") = "LA QUANTITE COMMANDEE EST DEJA ATTEINTE CONTINUER ?"
                                    Row.Item("PALETTE") = Value
                                    Row.Item("USCREATION") = General.Ds.Personnel
                                    Row.Item("DTCREATION") = Now
                                    General.Ds.Tables("SPERRLIVR").Table.Rows.Add(Row)
                                    General.Ds.SaveDataRow(Row, True)
                                    If General.Message("LA QUANTITE COMMANDEE EST DEJA ATTEINTE CONTINUER ?", False, Nothing, True) = DialogResult.Yes Then
                                        RowScanLg = General.Ds.Tables("SCANLG").Table.Select("ARTICLE='" + RowMvt.Item("ARTICLE") + "' AND CBET=" + CBET.ToString)(0)
                                        _LockAsk = True
                                        _LockAskArticle = RowMvt.Item("ARTICLE")
                                    Else
                                        General.Message("ENLEVEZ LE PAQUET " & Value & " !", True, Nothing, False)
                                        Exit Sub
                                    End If
                                Else
                                    RowScanLg = General.Ds.Tables("SCANLG").Table.Select("ARTICLE='" + RowMvt.Item("ARTICLE") + "' AND CBET=" + CBET.ToString)(0)
                                End If
                            Else
                                ' Same pattern for an article absent from the order, with its own
                                ' flag. A no exits before the movement is touched.
                                If _LockAskArt = False Or General.IsNull(_LockAskArticle, "") <> RowMvt.Item("ARTICLE") Then
                                    Dim Row As System.Data.DataRow = General.Ds.Tables("SPERRLIVR").Table.NewRow
                                    Row("CBET") = CBET
                                    Row("CONTAINEUR") = CONTAIN
                                    ' The shown article drops its first four characters, so an
                                    ' article ABCD1234 shows as 1234. A code shorter than four
                                    ' characters throws and ends in the outer Catch.
                                    Row.Item("MESS") = "L'ARTICLE " & RowMvt.Item("ARTICLE").ToString.Substring(4, RowMvt.Item("ARTICLE").ToString.Length - 4) & " N'EST PAS EN COMMANDE" & vbCrLf & "CONTINUER ?"
                                    Row.Item("PALETTE") = Value
                                    Row.Item("USCREATION") = General.Ds.Personnel
                                    Row.Item("DTCREATION") = Now
                                    General.Ds.Tables("SPERRLIVR").Table.Rows.Add(Row)
                                    General.Ds.SaveDataRow(Row, True)
                                    General.Message("L'ARTICLE " & RowMvt.Item("ARTICLE").ToString.Substring(4, RowMvt.Item("ARTICLE").ToString.Length - 4) & " N'EST PAS EN COMMANDE !", True, Nothing, False)
                                    If General.Message("L'ARTICLE " & RowMvt.Item("ARTICLE").ToString.Substring(4, RowMvt.Item("ARTICLE").ToString.Length - 4) & " N'EST PAS EN COMMANDE" & vbCrLf & "CONTINUER ?", False, Nothing, True) = DialogResult.No Then
                                        Exit Sub
                                    End If
                                    _LockAskArt = True
                                    _LockAskArticle = RowMvt.Item("ARTICLE")
                                End If
                            End If
                            ' The stock row is marked LIVR and saved before the delivery line is
                            ' created. A failure in the block below is logged and shown, and does
                            ' not undo this save.
                            RowMvt.Item("LOC") = "LIVR"
                            RowMvt.Item("USMODIFICATION") = General.Ds.Personnel
                            RowMvt.Item("DTMODIFICATION") = DateTime.Now
                            ' MODLOC is flagged true along with the LIVR location, the operator
                            ' and the time of the change.
                            RowMvt.Table.Columns("MODLOC").ReadOnly = False
                            RowMvt.Item("MODLOC") = True
                            General.Ds.SaveDataRow(RowMvt, True)

                            Try
                                ' New delivery line: CBLG 0, quantity from the movement, weight
                                ' from SPPOIDS or 0 when null, and MOD false until the container
                                ' is finished.
                                Dim rowLg As System.Data.DataRow = General.Ds.Tables("GCLG_PALETTE").Table.NewRow
                                rowLg.Table.Columns("SUPPRIMER").ReadOnly = False
                                rowLg.Table.Columns("LOC").ReadOnly = False
                                rowLg.Table.Columns("MOD").ReadOnly = False
                                rowLg.Table.Columns("QUAL").ReadOnly = False
                                rowLg.Table.Columns("POIDS").ReadOnly = False
                                rowLg.Item("CBLG") = 0
                                rowLg.Item("CBET") = CBET
                                rowLg.Item("QTE_UN_STOCK") = RowMvt.Item("QTE_UN_STOCK")
                                rowLg.Item("POIDS") = General.IsNull(RowMvt.Item("SPPOIDS"), 0)
                                rowLg.Item("PALETTE") = Value
                                rowLg.Item("USCREATION") = General.Ds.Personnel
                                rowLg.Item("DTCREATION") = DateTime.Now
                                rowLg.Item("SPCONTAINER") = CONTAIN
                                rowLg.Item("MOD") = False
                                Try
                                    ' QUAL is the two characters at offset 6 of the article, so
                                    ' ABCDEF12XY gives 12. A change from the previous package's
                                    ' quality only warns. When the article is too short, the empty
                                    ' Catch leaves QUAL unset and Qual unchanged.
                                    rowLg.Item("QUAL") = RowMvt.Item("ARTICLE").ToString.Substring(6, 2)
                                    If Not Qual Is Nothing Then
                                        If Not (Qual = rowLg.Item("QUAL")) Then
                                            General.Message("NOUVELLE QUALITE SUR LE CONTAINEUR !", True, Nothing, False)
                                        End If
                                    End If
                                    Qual = rowLg.Item("QUAL")
                                Catch
                                End Try

                                ' InsertAt 0 puts the new row first in the table, and the grid's
                                ' first row is then selected.
                                General.Ds.Tables("GCLG_PALETTE").Table.Rows.InsertAt(rowLg, 0)
                                General.Ds.SaveDataRow(rowLg, True)
                                If CType(Me.DG.DataSource, DataView).Count > 0 Then Me.DG.Select(0)
                            Catch ex As Exception
                                Dim Row As System.Data.DataRow = General.Ds.Tables("SPERRLIVR").Table.NewRow
                                Row("CBET") = CBET
                                Row("CONTAINEUR") = CONTAIN
                                Row.Item("MESS") = Strings.Left((ex.Message + vbCrLf + General.IsNull(ex.StackTrace, "")).ToString, 499)
                                Row.Item("PALETTE") = Value
                                Row.Item("USCREATION") = General.Ds.Personnel
                                Row.Item("DTCREATION") = Now
                                General.Ds.Tables("SPERRLIVR").Table.Rows.Add(Row)
                                General.Ds.SaveDataRow(Row, True)
                                General.Message(ex.Message, True, Nothing, True)
                            End Try
                            ' Re-assigning the current container runs the DrCont setter, which
                            ' calls LoadLg to rebuild the line view for the same order and
                            ' container.
                            _DrSechLg = Nothing

                            DrCont = _DrCont

                            Me.LblStat.Text = PIEC & " N:" & General.Ds.Tables("GCLG_PALETTE").Table.Select("ISNULL(SUPPRIMER,0)=0" & " AND SPCONTAINER='" & CONTAIN & "' AND CBET=" & CBET.ToString).Count.ToString & " Q:" & CType(General.IsNull(General.Ds.Tables("GCLG_PALETTE").Table.Compute("SUM(QTE_UN_STOCK)", "ISNULL(SUPPRIMER,0)=0" & " AND SPCONTAINER='" & CONTAIN & "' AND CBET=" & CBET.ToString), 0.0), Decimal).ToString("0.000")
                            Me.LblStat.Text &= vbCrLf & " POIDS:" & CType(General.IsNull(General.Ds.Tables("GCLG_PALETTE").Table.Compute("SUM(POIDS)", "ISNULL(SUPPRIMER,0)=0" & " AND SPCONTAINER='" & CONTAIN & "' AND CBET=" & CBET.ToString), 0.0), Decimal).ToString("0.000")
                        End If
                    End If
                ElseIf Value.Length = 7 Then
                    If General.Ds.Tables("SCANET").Table.Select("PIECE='" & Value & "' AND ISNULL(SPFIN,0)=0").Length > 0 Then
                        ' The view is narrowed to this one order so that item 0 is that order.
                        ' DrSech then moves to its containers, and the filter is restored
                        ' afterwards so the order list is whole again.
                        Me.DvSech.RowFilter = "ISNULL(SPFIN,0)=0 AND PIECE='" & Value & "'"
                        DrSech = Me.DvSech.Item(0)
                        Me.DvSech.RowFilter = "ISNULL(SPFIN,0)=0 "
                    Else
                        General.Message("CODE NON RECONNU !", True, Nothing, True)
                    End If
                Else
                    General.Message("CODE NON RECONNU !", True, Nothing, True)
                End If
            End If
        Catch ex As Exception
            Dim Row As System.Data.DataRow = General.Ds.Tables("SPERRLIVR").Table.NewRow
            Row("CBET") = CBET
            Row("CONTAINEUR") = CONTAIN
            Row.Item("MESS") = Strings.Left((ex.Message + vbCrLf + General.IsNull(ex.StackTrace, "")).ToString, 499)
            Row.Item("PALETTE") = Value
            Row.Item("USCREATION") = General.Ds.Personnel
            Row.Item("DTCREATION") = Now
            General.Ds.Tables("SPERRLIVR").Table.Rows.Add(Row)
            General.Ds.SaveDataRow(Row, True)
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Sub

#Region " MESSAGES "
    ''' <summary>
    ''' The exit button steps back one level. From orders it raises ButtonClicked for the host, from
    ''' containers it clears the order, from lines it clears the container, and otherwise it clears
    ''' the line selection.
    ''' </summary>
    Private Sub Btn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSortie.Click
        If sender Is Me.BtnSortie Then
            If Me.DG.DataSource Is Me.DvSech Then
                RaiseEvent ButtonClicked(sender, e)
            ElseIf Me.DG.DataSource Is Me.DvCont Then
                DrSech = Nothing
            ElseIf Me.DG.DataSource Is Me.DvSechLg Then
                ' Clearing DrCont reloads the container list, so DG shows DvCont again and
                ' BtnFin_Click then asks to finish the container at the grid's current row.
                DrCont = Nothing
                If Me.DvCont.Count > 0 Then BtnFin_Click(sender, e)
            Else
                DrSechLg = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Key map: Escape acts as the exit button, Up and Down move the selection within the view,
    ''' Right asks for a code by hand, Return opens the highlighted container, F1 creates a
    ''' container and F2 finishes one.
    ''' </summary>
    Private Sub Palette_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Btn_Click(Me.BtnSortie, New System.EventArgs)
                e.Handled = True
            Case Keys.Up
                If Me.DG.CurrentRowIndex > 0 Then
                    Dim Indx As Integer = Me.DG.CurrentRowIndex
                    Me.DG.UnSelect(Indx)
                    Me.DG.CurrentRowIndex = Indx - 1
                    Me.DG.Select(Me.DG.CurrentRowIndex)
                End If
            Case Keys.Right
                Dim Pal As String = General.InputBox("CODE BARRE ?", Nothing, Nothing)
                ' Numeric input is left-padded to eight digits, so 12345 becomes 00012345 and Scan
                ' takes it as a package.
                If IsNumeric(Pal) Then Pal = Pal.PadLeft(8, "0")
                Scan(Pal)
            Case Keys.Down
                ' Down stops at the last row of whichever DataView DG currently shows.
                If Me.DG.CurrentRowIndex < CType(Me.DG.DataSource, DataView).Count - 1 Then
                    Dim Indx As Integer = Me.DG.CurrentRowIndex
                    Me.DG.UnSelect(Indx)
                    Me.DG.CurrentRowIndex = Indx + 1
                    Me.DG.Select(Me.DG.CurrentRowIndex)
                End If

            Case Keys.Return, Keys.Enter
                If Me.DG.DataSource Is Me.DvSech Then
                    If Me.DG.CurrentRowIndex > -1 Then
                    End If
                ElseIf Me.DG.DataSource Is Me.DvCont Then
                    If Me.DG.CurrentRowIndex > -1 Then DrCont = Me.DvCont.Item(Me.DG.CurrentRowIndex)
                End If
            Case Keys.F1
                BtnNv_Click(sender, e)
            Case Keys.F2
                Me.BtnFin_Click(sender, e)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Closes the container highlighted in the container list after confirmation. All its lines get
    ''' MOD true, its SCANCONT row gets a PLOMB value, and the screen returns to the order list.
    ''' </summary>
    Private Sub BtnFin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnFin.Click
        Try
            ' The grid's row is a container only while the grid shows the container list.
            If Me.DG.CurrentRowIndex > -1 And Me.DG.DataSource Is Me.DvCont Then
                If General.Message("ETES VOUS CERTAIN D'AVOIR TERMINE LE CHARGEMENT " & vbCrLf & Me.DvCont.Item(Me.DG.CurrentRowIndex).Item("CONTAINER").ToString & " ?", False, Nothing, True) = DialogResult.Yes Then
                    Dim Plomb As String = "???"
                    If Plomb = "Cancel" Then Exit Sub
                    ' Rows are matched on SPCONTAINER within the container's order (CBET): names are
                    ' numbered per order.
                    Dim Rows As DataRow() = General.Ds.Tables("GCLG_PALETTE").Table.Select("SPCONTAINER='" & Me.DvCont.Item(Me.DG.CurrentRowIndex).Item("CONTAINER").ToString & "' AND CBET=" & Me.DvCont.Item(Me.DG.CurrentRowIndex).Item("CBET").ToString)
                    General.Ds.Tables("GCLG_PALETTE").Table.Columns("MOD").ReadOnly = False
                    General.Ds.Tables("GCLG_PALETTE").Table.Columns("LOC").ReadOnly = False
                    Dim I As Integer
                    For I = 0 To Rows.Length - 1
                        Rows(I).Item("MOD") = True
                        ' Each line is saved on its own as soon as it is flagged.
                        General.Ds.SaveDataRow(Rows(I), True)
                    Next
                    ' Takes the first SCANCONT row with this name and order. A missing row makes
                    ' the index throw, which the Catch logs.
                    Dim MyCont As System.Data.DataRow = General.Ds.Tables("SCANCONT").Table.Select("CONTAINER='" & Me.DvCont.Item(Me.DG.CurrentRowIndex).Item("CONTAINER").ToString & "' AND CBET=" & Me.DvCont.Item(Me.DG.CurrentRowIndex).Item("CBET").ToString)(0)
                    MyCont.Table.Columns("PLOMB").ReadOnly = False
                    ' PLOMB gets SANS PLOMB when Plomb is empty. Once PLOMB is not empty, the
                    ' container no longer passes the ISNULL(PLOMB,'')='' filter of LoadCont, and
                    ' the DrCont setter refuses it.
                    MyCont.Item("PLOMB") = IIf(General.IsNull(Plomb, "") = "", "SANS PLOMB", Plomb)
                    General.Ds.SaveDataRow(MyCont, False)

                    ' Clearing the order runs LoadEt, which returns to the order list.
                    DrSech = Nothing

                End If
            Else
                General.Message("VEUILLEZ SELECTIONNER LE CONTAINER !", True, Nothing, True)
            End If
        Catch ex As Exception
            Dim Row As System.Data.DataRow = General.Ds.Tables("SPERRLIVR").Table.NewRow
            Row("CBET") = CBET
            Row("CONTAINEUR") = CONTAIN
            Row.Item("MESS") = Strings.Left((ex.Message + vbCrLf + General.IsNull(ex.StackTrace, "")).ToString, 499)
            ' Errors from this button are logged with FIN PAL in place of a package code.
            Row.Item("PALETTE") = "FIN PAL"
            Row.Item("USCREATION") = General.Ds.Personnel
            Row.Item("DTCREATION") = Now
            General.Ds.Tables("SPERRLIVR").Table.Rows.Add(Row)
            General.Ds.SaveDataRow(Row, True)
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Sub

#End Region

#Region " DATAROW "

    ''' <summary>
    ''' A click on a cell selects that row and, at container or line level, pushes it through DrCont
    ''' or DrSechLg. A click on a column header sorts the shown view by that column.
    ''' </summary>
    Private Sub DG_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DG.MouseDown
        If Me.DG.HitTest(e.X, e.Y).Row > -1 And Me.DG.HitTest(e.X, e.Y).Column > -1 And Me.DG.Enabled Then
            ' The grid is disabled while the selection changes, since the setters may rebind DG.
            ' The Enabled checks make clicks during that time do nothing.
            Me.DG.Enabled = False
            If Me.DG.CurrentRowIndex > -1 Then Me.DG.UnSelect(Me.DG.CurrentRowIndex)
            Me.DG.CurrentRowIndex = Me.DG.HitTest(e.X, e.Y).Row
            If Me.DG.DataSource Is Me.DvSech Then
            ElseIf Me.DG.DataSource Is Me.DvCont Then
                DrCont = Me.DvCont.Item(Me.DG.CurrentRowIndex)
            ElseIf Me.DG.DataSource Is Me.DvSechLg Then
                DrSechLg = Me.DvSechLg.Item(Me.DG.CurrentRowIndex)
            End If
            Me.DG.Enabled = True
        ElseIf Me.DG.HitTest(e.X, e.Y).Row = -1 And Me.DG.HitTest(e.X, e.Y).Column > -1 And Me.DG.Enabled Then
            Dim MyDv As DataView = CType(Me.DG.DataSource, DataView)
            ' The sort column is the MappingName of the clicked column in the table style named
            ' after the view's table.
            Dim ColSort As String = DG.TableStyles(MyDv.Table.TableName).GridColumnStyles(Me.DG.HitTest(e.X, e.Y).Column).MappingName
            ' A second click on the same column flips ASC to DESC; any other current sort gives
            ' ASC.
            If MyDv.Sort = ColSort & " ASC" Then
                MyDv.Sort = ColSort & " DESC"
            Else
                MyDv.Sort = ColSort & " ASC"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selecting an order sets CBET, PIEC and ID, clears both continue-anyway flags and opens its
    ''' container list. Nothing goes back to the order list.
    ''' </summary>
    Private Property DrSech() As System.Data.DataRowView
        Get
            Return _DrSech
        End Get
        Set(ByVal Value As System.Data.DataRowView)
            _DrSech = Value
            If _DrSech Is Nothing Then
                CBET = Nothing
                PIEC = Nothing
                ID = Nothing
            Else
                CBET = _DrSech.Item("CBET")
                PIEC = _DrSech.Item("PIECE")
                ID = _DrSech.Item("ID")
            End If
            _LockAsk = False
            _LockAskArt = False
            _LockAskArticle = Nothing
            If _DrSech Is Nothing Then
                LoadEt()
            Else
                LoadCont()
            End If
        End Set
    End Property

    ''' <summary>
    ''' CONTAIN is set from the value before any check. With an order open, Nothing returns to the
    ''' container list, a container with a PLOMB is refused with a message, and any other container
    ''' opens its lines. With no order open, the order list is shown.
    ''' </summary>
    Private Property DrCont() As System.Data.DataRowView
        Get
            Return _DrCont
        End Get
        Set(ByVal Value As System.Data.DataRowView)
            If Value Is Nothing Then
                CONTAIN = Nothing
            Else
                CONTAIN = Value.Item("CONTAINER")
            End If
            If Not _DrSech Is Nothing Then
                If Value Is Nothing Then
                    _DrCont = Value
                    LoadCont()
                ElseIf General.IsNull(Value.Item("PLOMB"), "") <> "" Then
                    General.Message("LE CONTAINER N'EST PAS VALIDE !", True, Nothing, True)
                Else
                    _DrCont = Value
                    LoadLg()
                End If
            Else
                LoadEt()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Storing a line reloads a level only when one is missing: with no order the order list is
    ''' shown, with no container the container list is shown.
    ''' </summary>
    Private WriteOnly Property DrSechLg() As System.Data.DataRowView
        Set(ByVal Value As System.Data.DataRowView)
            _DrSechLg = Value
            If Not _DrSech Is Nothing Then
                If Not Me.DrCont Is Nothing Then
                Else
                    LoadCont()
                End If
            Else
                LoadEt()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order level: clears container and line state, builds DvSech over SCANET sorted by PIECE with
    ''' only unfinished orders, binds it and hides the finish, new and delete buttons.
    ''' </summary>
    Private Sub LoadEt()
        _DrCont = Nothing
        CONTAIN = Nothing
        _DrSechLg = Nothing

        Me.LblStat.Text = "SELECTION COMMANDE"

        DvSech = New System.Data.DataView(General.Ds.Tables("SCANET").Table)
        DvSech.Sort = "PIECE"
        DvSech.RowFilter = "ISNULL(SPFIN,0)=0 "
        Me.DG.DataSource = DvSech
        If DvSech.Count > 0 Then Me.DG.Select(0)
        BtnFin.Visible = False
        BtnNv.Visible = False
        BtnSuppr.Visible = False
        ' The button panel is one exit-button height plus 6 here, three times that at container
        ' level and twice that at line level.
        Me.Panel1.Height = BtnSortie.Height + 6
    End Sub

    ''' <summary>
    ''' Container level: lists the order's SCANCONT rows with no PLOMB, shows the finish and new
    ''' buttons and clears the continue-anyway flags.
    ''' </summary>
    Private Sub LoadCont()
        _DrSechLg = Nothing
        Me.LblStat.Text = PIEC & " - " & ID
        DvCont = New System.Data.DataView(General.Ds.Tables("SCANCONT").Table)
        DvCont.RowFilter = "CBET=" & CBET.ToString & " AND ISNULL(PLOMB,'')=''"
        Me.DG.DataSource = DvCont
        If DvCont.Count > 0 Then Me.DG.Select(0)

        BtnFin.Visible = True
        BtnNv.Visible = True
        BtnSuppr.Visible = False
        Me.Panel1.Height = (BtnSortie.Height + 6) * 3
        _LockAsk = False
        _LockAskArt = False
        _LockAskArticle = Nothing
    End Sub

    ''' <summary>
    ''' Line level: shows the container's non-deleted GCLG_PALETTE lines for the current order,
    ''' shows only the delete button and writes the count, quantity and weight totals.
    ''' </summary>
    Private Sub LoadLg()
        Qual = Nothing
        DvSechLg = New System.Data.DataView(General.Ds.Tables("GCLG_PALETTE").Table)
        DvSechLg.RowFilter = "CBET=" & CBET.ToString & " AND ISNULL(SUPPRIMER,0)=0 AND SPCONTAINER='" & CONTAIN & "'"
        Me.DG.DataSource = DvSechLg
        BtnFin.Visible = False
        BtnNv.Visible = False
        BtnSuppr.Visible = True
        Me.Panel1.Height = (BtnSortie.Height + 6) * 2
        Me.LblStat.Text = PIEC & " N:" & General.Ds.Tables("GCLG_PALETTE").Table.Select("ISNULL(SUPPRIMER,0)=0" & " AND SPCONTAINER='" & CONTAIN & "' AND CBET=" & CBET.ToString).Count.ToString & " Q:" & CType(General.IsNull(General.Ds.Tables("GCLG_PALETTE").Table.Compute("SUM(QTE_UN_STOCK)", "ISNULL(SUPPRIMER,0)=0" & " AND SPCONTAINER='" & CONTAIN & "' AND CBET=" & CBET.ToString), 0.0), Decimal).ToString("0.000")
        Me.LblStat.Text &= vbCrLf & " POIDS:" & CType(General.IsNull(General.Ds.Tables("GCLG_PALETTE").Table.Compute("SUM(POIDS)", "ISNULL(SUPPRIMER,0)=0" & " AND SPCONTAINER='" & CONTAIN & "' AND CBET=" & CBET.ToString), 0.0), Decimal).ToString("0.000")
    End Sub

    ''' <summary>
    ''' Adds or reopens a container for the current order. The proposed name is one more than the
    ''' highest four-character name of the order, left-padded to four, so a highest name of 0007
    ''' gives 0008.
    ''' </summary>
    Private Sub BtnNv_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnNv.Click
        Try
            If Not DrSech Is Nothing Then
                Dim Cont As String = (General.IsNull(General.Ds.Tables("SCANCONT").Table.Compute("MAX(CONTAINER)", "LEN(CONTAINER)=4" & " AND CBET=" & CBET.ToString), 0) + 1).ToString.ToUpper.PadLeft(4, "0")
                Cont = General.InputBox("CMR ?", Cont, Nothing)
                ' An empty answer takes the proposed name again, then steps it up by one while a
                ' container of the order already has that name.
                If Cont = Nothing Then
                    Cont = (General.IsNull(General.Ds.Tables("SCANCONT").Table.Compute("MAX(CONTAINER)", "LEN(CONTAINER)=4" & " AND CBET=" & CBET.ToString), 0) + 1).ToString.ToUpper.PadLeft(4, "0")
                    DvCont.RowFilter = "CBET=" & CBET.ToString & " AND CONTAINER='" & Cont & "'"
                    While DvCont.Count <> 0
                        Cont = (CInt(Cont) + 1).ToString.ToUpper.PadLeft(4, "0")
                        DvCont.RowFilter = "CBET=" & CBET.ToString & " AND CONTAINER='" & Cont & "'"
                    End While
                End If
                If Cont = Nothing Then Exit Sub
                If Cont = "Cancel" Then Exit Sub

                ' An existing name is reused. A new name gets a SCANCONT row that is saved at
                ' once, and the view is rebuilt on the table so the filter sees the new row.
                DvCont.RowFilter = "CBET=" & CBET.ToString & " AND CONTAINER='" & Cont & "'"
                If Me.DvCont.Count = 0 Then
                    Dim Row As DataRow = General.Ds.Tables("SCANCONT").Table.NewRow
                    Row.Item("CBET") = CBET
                    Row.Item("CONTAINER") = Cont
                    General.Ds.Tables("SCANCONT").Table.Rows.Add(Row)
                    General.Ds.SaveDataRow(Row, True)
                    Me.DvCont = New System.Data.DataView(General.Ds.Tables("SCANCONT").Table)
                    DvCont.RowFilter = "CBET=" & CBET.ToString & " AND CONTAINER='" & Cont & "'"
                End If

                ' Opening the container through DrCont goes to its lines, or shows a refusal
                ' message if it is sealed. The filter is then restored to the order's unsealed
                ' containers.
                If Me.DvCont.Count > 0 Then DrCont = Me.DvCont.Item(0)
                Me.DvCont.RowFilter = "CBET=" & CBET.ToString & " AND ISNULL(PLOMB,'')=''"
            End If
        Catch ex As Exception
            Dim Row As System.Data.DataRow = General.Ds.Tables("SPERRLIVR").Table.NewRow
            Row("CBET") = CBET
            Row("CONTAINEUR") = CONTAIN
            Row.Item("MESS") = Strings.Left((ex.Message + vbCrLf + General.IsNull(ex.StackTrace, "")).ToString, 499)
            Row.Item("PALETTE") = "FIN PAL"
            Row.Item("USCREATION") = General.Ds.Personnel
            Row.Item("DTCREATION") = Now
            General.Ds.Tables("SPERRLIVR").Table.Rows.Add(Row)
            General.Ds.SaveDataRow(Row, True)
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles delete mode between red, which makes the next package scan remove a package, and
    ''' BlanchedAlmond, the normal adding mode.
    ''' </summary>
    Private Sub BtnSuppr_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSuppr.Click
        If Me.BtnSuppr.BackColor = Color.Red Then
            Me.BtnSuppr.BackColor = Color.BlanchedAlmond
            Exit Sub
        End If
        Me.BtnSuppr.BackColor = Color.Red
    End Sub
#End Region

End Class
