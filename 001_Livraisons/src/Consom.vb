''' <summary>
''' Drives a barcode-scanning screen that consumes stock against a production series. Scan routes
''' each code by its shape. A series code loads the series' open needs into DvPiece and the grid,
''' and a V code locks a location. A pallet code, SHUTTLE or a locked article code books a
''' consumption, another 7-character code shows where an article is stocked, and a 10-digit carton
''' code prepares one unit. PIECE, DvPiece, Drs and _LockVitr carry state from one scan to the next,
''' so a series must be scanned before consuming, and InitSaisie clears them together. Each changed
''' row is passed to Ds.SaveDataRow, and BtnTerm calls Ds.SaveServer.
''' </summary>
Public Class Consom
    Implements IScanable

    Private ValScan As Mess


    Private SqlCd As SqlClient.SqlCommand
    ''' <summary>
    ''' Empty three-column table bound to the grid whenever no series is loaded.
    ''' </summary>
    Private TBCHANGELOC As DataTable
    Public Event ButtonClicked(ByVal sender As Object, ByVal EA As System.EventArgs) Implements IScanable.ButtonClicked

    ''' <summary>
    ''' Forwards key presses from the host to the same handler the control uses for its own keys.
    ''' </summary>
    Public Sub KeyDownMain(ByVal sender As Object, _
                          ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain

        Palette_KeyDown(sender, e)
    End Sub
    ''' <summary>
    ''' The three parameters are not read; loading only resets the input state.
    ''' </summary>
    Public Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load
        InitSaisie()
    End Sub

    ''' <summary>
    ''' Location scanned as a V code; while it is not empty, article codes consume from that
    ''' location instead of from a pallet.
    ''' </summary>
    Private _LockVitr As String
    ''' <summary>
    ''' Stock rows from the last consumption lookup, reused across the steps of that consumption.
    ''' </summary>
    Private Drs() As DataRow
    ''' <summary>
    ''' Current series code; Nothing means no series has been scanned yet.
    ''' </summary>
    Private PIECE As String
    ''' <summary>
    ''' Needs of the current series, filtered to quantities still above zero.
    ''' </summary>
    Private DvPiece As DataView
    Public Sub Scan(ByVal Value As String) Implements IScanable.Scan
        Try
            BtnShuttle.Visible = False
            ' In VB, an empty string also compares equal to Nothing, so blank input leaves here
            ' too.
            If Value = Nothing Then Exit Sub
            If Value = "Cancel" Then Return
            Value = Value.ToUpper
            Dim PASHUT As Boolean
            ' And binds tighter than Or here: GC or GE codes of 12 or 13 characters, or L codes of
            ' exactly 7. Because this branch is tested first, a 7-character L code is always taken
            ' as a series, never as an article.
            If (Value Like "GC*" Or Value Like "GE*") And (Value.Length = 12 Or Value.Length = 13) Or _
            Value Like "L*" And Value.Length = 7 Then 'Flechage
                PIECE = Value

                DvPiece = New DataView(Ds.Tables("SPPISTOLPRD").Table)
                If Value Like "L*" Or Value Like "GE*" Then
                    ' The finish button is offered only for GC series.
                    BtnTerm.Visible = False
                Else
                    BtnTerm.Visible = True
                End If
                DvPiece.RowFilter = "PIECE='" & PIECE & "' AND QTE_UN_STOCK>0"
                DvPiece.Sort = "LOC"
                DG.DataSource = DvPiece

                If DvPiece.Count > 0 Then
                    Label2.Text = DvPiece.Item(0).Item("LIBELLE")
                Else
                    ' No open need remains, so the user is asked for a location.
                    LblStat.Text = "LOCALISATION ?"
                End If
            ElseIf Value.Length = 5 And Value.StartsWith("V") Then
                _LockVitr = Value
                LblStat.Text = "CODE ARTICLE ?"
            ElseIf Value.Length = 8 And IsNumeric(Value) Or _
                Value = "SHUTTLE" Or _
                Value.Length = 7 And Not _LockVitr = String.Empty And Not _
                IsNumeric(Value) And Value.IndexOf("-") = -1 And Not _
                Value = "SHUTTLE" Then
                ' A consumption has to be charged to a series, so a missing PIECE stops here
                ' before any stock is touched.
                If PIECE = Nothing Then
                    General.Message("VOUS N'AVEZ PAS SCANNE DE SERIE !", True, Nothing, True)
                    Return
                End If
                If PIECE Like "GE*" Then
                    General.Message("VEUILLEZ SCANNER LE CODE COLIS !", True, Nothing, True)
                    Return
                End If
                Dim MtlReload As Boolean
                Dim Drp() As DataRow
' Re-entered at most once, after the stock of an 8-digit pallet has been reloaded.
RESCAN:
                If Not _LockVitr = String.Empty Then
                    Ds.RefreshStock(_LockVitr, "LOC")
                    Drs = Ds.Tables("SPLocStockTb").Table.Select("LOC='" & _LockVitr & "' AND ARTICLE='" & Value.Replace("'", "''") & "' AND ISNEW=0")
                Else
                    Ds.RefreshStock(Value, "PALETTE")
                    Drs = Ds.Tables("SPLocStockTb").Table.Select("PALETTE='" & Value & "' AND ISNEW=0")
                End If
                Dim Qte As String = "0"
                If Drs.Count = 0 Then
                    ' Retries only when the reload reports success, no retry has happened yet and
                    ' the code is an 8-digit pallet; MtlReload prevents an endless loop.
                    If Ds.RefreshStock(Value, "PALETTE") And Not MtlReload And Value.Length = 8 And IsNumeric(Value) Then
                        'Si scan de palette & QTE_UN_STOCK(stk)=0 & QTE_UN_STOCK(piece)>0 & Retour MTL
                        'alors Recharger le stock du contenant 
                        MtlReload = True
                        GoTo RESCAN
                    Else
                        General.Message("LE CONTENANT " & Value & " N'EXISTE PAS !", True, Nothing, True)
                        Return
                    End If
                Else
                    If _LockVitr = String.Empty Then
                        ' Matches the pallet's article against any need row of the series; if the
                        ' need is already at zero the row still matches here and is rejected later
                        ' by the quantity check.
                        Drp = DvPiece.Table.Select("PIECE='" & PIECE & "' AND ARTICLE='" & Drs(0)("ARTICLE").ToString.Replace("'", "''") & "'")
                        If Drp.Count = 0 Then
                            General.Message("L'ARTICLE N'EST PAS SUR LA SERIE OU EST DEJA CONSOMME !", True, Nothing, True)
                            Return
                        End If
                    Else
                        Drp = DvPiece.Table.Select("PIECE='ZZZ'")
                    End If
                End If
                ' The stock available in the container; it decides below whether the container
                ' ends up empty.
                Dim MaxQte As Integer = Drs(0).Item("QTE_UN_STOCK")
                ' L series offer the whole container first; declining or not confirming leads to
                ' free entry, which repeats until the input is numeric or Cancel.
                If PIECE Like "L*" Then
                    If General.Message("CONSOMMER TOUTE LA QUANTITE " & MaxQte.ToString & " ?", False, Nothing, False) = Windows.Forms.DialogResult.No Then
CONSIGNE_HS:
                        Qte = General.InputBox("QUANTITE ?", Nothing, Nothing, 0)
                        Qte = General.ConvertLocal(Qte)
                        If Qte = "Cancel" Then
                            General.Message("SAISIE ANNULEE!", True, Nothing, True)
                            Return
                        End If
                        If Qte = "" Then GoTo CONSIGNE_HS
                        If Not IsNumeric(Qte) Then GoTo CONSIGNE_HS
                    Else
                        Qte = CDbl(Drs(0).Item("QTE_UN_STOCK"))
                        If General.Message("CONFIRMEZ VOUS CONSOMMER TOUTE LA QUANTITE " & Qte & " ?", False, Nothing, False) = Windows.Forms.DialogResult.No Then
                            GoTo CONSIGNE_HS
                        Else
                            PASHUT = True
                        End If
                    End If

                ElseIf Not _LockVitr = String.Empty Then
LOCK:
                    Qte = General.InputBox("QUANTITE ?", Nothing, Nothing, 0)
                    Qte = General.ConvertLocal(Qte)
                    If Qte = "Cancel" Then
                        General.Message("SAISIE ANNULEE!", True, Nothing, True)
                        Return
                    End If
                    If Qte = "" Then GoTo LOCK
                    If Not IsNumeric(Qte) Then GoTo LOCK
                Else
                    ' Small needs (3 or less) are consumed one unit at a time without a prompt.
                    If Drp(0).Item("QTE_UN_STOCK") > 3 Then
QTE:
                        Qte = General.InputBox("QUANTITE ?", Nothing, Nothing, 0)
                        Qte = General.ConvertLocal(Qte)
                        If Qte = "Cancel" Then
                            General.Message("SAISIE ANNULEE!", True, Nothing, True)
                            Return
                        End If
                        If Qte = "" Then GoTo QTE
                        If Not IsNumeric(Qte) Then GoTo QTE
                    Else
                        Qte = 1
                    End If
                    'default = 1; cf module touch
                End If
                ' Qte is a string, so this compares it numerically; entering 0 cancels and also
                ' clears the series.
                If Qte = 0 Then
                    General.Message("QUANTITE 0 SAISIE ANNULEE!", True, Nothing, True)
                    InitSaisie()
                    Return
                End If

                ' Example: MaxQte 10. Entering 12 asks for confirmation and then treats the
                ' container as emptied, entering 10 empties it at once, and entering 4 falls
                ' through to the empty-container questions.
                If CInt(Qte) > MaxQte Then
                    If General.Message("LA QUANTITE EST SUPERIEURE A CELLE EN STOCK !" & vbCrLf & "CONTINUER ?", False, Nothing, True) = Windows.Forms.DialogResult.No Then
                        Return
                    Else
                        PASHUT = True
                    End If
                ElseIf Qte = MaxQte Then
                    PASHUT = True
                End If
                ' For partial quantities, the user must confirm twice that the container is empty
                ' before it is closed.
                If Not PASHUT Then
                    If General.Message("LE CONTENANT EST-IL VIDE ?", False, Nothing, False) = Windows.Forms.DialogResult.Yes Then
                        If General.Message("CONFIRMEZ VOUS QUE LE CONTENANT EST-IL VIDE ?", False, Nothing, False) = Windows.Forms.DialogResult.Yes Then
                            PASHUT = True
                        End If
                    End If
                End If

                ' Only series consumptions reduce a need; a locked location books stock without
                ' touching the series.
                If _LockVitr = String.Empty Then
                    If Not PIECE Like "L*" Then
                        ' Example: need 5, Qte 10, so the consumption is refused. L series skip
                        ' this check, so their need can go below zero.
                        If Drp(0).Item("QTE_UN_STOCK") < Qte Then
                            General.Message("VOUS VOULEZ CONSOMMER PLUS QUE LE BESOIN SAISIE ANNULEE!", True, Nothing, True)
                            Return
                        End If
                    End If

                    Drp(0)("QTE_UN_STOCK") -= Qte 'ON ENLEVE LA QTE SUR LA PIECE
                    Ds.SaveDataRow(Drp(0), False)
                End If
                ' Records the movement as a new negative stock row tagged with the series. TERM
                ' carries whether the container was emptied.
                Dim NewDr As DataRow = Ds.Tables("SPLocStockTb").Table.NewRow

                ' Locked-location consumptions are booked under the fixed pallet name VITRAGE.
                NewDr.Item("PALETTE") = IIf(Not _LockVitr = String.Empty, "VITRAGE", Value)
                NewDr("ISNEW") = True
                NewDr.Item("LOC") = IIf(Value = "SHUTTLE", "", General.IsNull(Drs(0).Item("LOC"), ""))
                NewDr.Item("QTE_UN_STOCK") = -Qte
                NewDr.Item("ARTICLE") = Drs(0).Item("ARTICLE")
                NewDr.Item("REF_INTERNE") = PIECE
                NewDr("FUSION") = True
                NewDr("TERM") = PASHUT
                Ds.Tables("SPLocStockTb").Table.Rows.Add(NewDr)
                Ds.SaveDataRow(NewDr, False)
                ' An emptied container's stock row is zeroed and deleted; otherwise only the
                ' consumed quantity is subtracted.
                If PASHUT Then
                    Drs(0).Item("QTE_UN_STOCK") = 0 'CONSOMME LE CONTENANT ENTIER
                    Drs(0).Delete()
                Else
                    Drs(0).Item("QTE_UN_STOCK") -= Qte
                End If
                Ds.SaveDataRow(Drs(0), False)
                ' The view only keeps needs above zero, so a count of zero means the series is
                ' complete and the screen resets.
                If DvPiece.Count = 0 Then
                    InitSaisie()
                End If

            ElseIf Value.Length = 7 And Not IsNumeric(Value) And Value.IndexOf("-") = -1 And Not _
                Value = "SHUTTLE" Then 'Locgerbev2
                Dim MsQte As String = "STOCK :" & vbCrLf
                ' For GE series, counts cartons per location. Rows are sorted by LOC so each
                ' location appears once, with its COUNT of CB.
                If PIECE Like "GE*" Then
                    Dim DrsLivr() As DataRow = Ds.Tables("PALETTESLIVR").Table.Select("ARTICLE='" & Value.Replace("'", "''") & "'", "LOC")
                    Dim LastLoc As String = ""
                    For K As Integer = 0 To DrsLivr.Count - 1
                        If LastLoc <> DrsLivr(K)("LOC") Then
                            LastLoc = DrsLivr(K)("LOC")
                            MsQte += DrsLivr(K)("LOC") + " " + Ds.Tables("PALETTESLIVR").Table.Compute("COUNT(CB)", "ARTICLE='" & Value.Replace("'", "''") & "' AND LOC='" & LastLoc & "'").ToString + vbCrLf
                        End If
                    Next

                Else
                    Ds.RefreshStock(Value, "ARTICLE")
                    Dim DrsArt() As DataRow = Ds.Tables("SPLocStockTb").Table.Select("ARTICLE='" & Value.Replace("'", "''") & "' AND ISNEW=0 AND QTE_UN_STOCK>0", "LOC")
                    For K As Integer = 0 To DrsArt.Count - 1
                        MsQte += DrsArt(K)("LOC") + " " + DrsArt(K)("PALETTE") + vbCrLf
                        ' PASHUT is reused here as a flag meaning some of the article sits at the
                        ' SHUTTLE location.
                        If DrsArt(K)("LOC") = "SHUTTLE" Then 'cf datagrid
                            PASHUT = True
                        End If
                    Next

                    ' The button sends the series' needs, so it needs a series.
                    If PASHUT And Not PIECE = Nothing Then
                        BtnShuttle.Visible = True
                        ' The tag carries the article for BtnShuttle_Click when only that article
                        ' is sent.
                        BtnShuttle.Tag = Value
                    Else
                        BtnShuttle.Visible = False
                        BtnShuttle.Tag = Nothing
                    End If
                End If
                General.Message(MsQte, True, Nothing, True)
            ElseIf Value.Length = 10 And IsNumeric(Value) Then 'Loccarton
                ' CB is compared as a number, which the 10-digit numeric check above allows.
                Drs = Ds.Tables("PALETTESLIVR").Table.Select("CB=" & Value)
                If Drs.Length = 0 Then
                    General.Message("LE CODE CARTON N'EST PAS RECONNU OU DEJA ATTRIBUE !", True, Nothing, True)
                    Return
                End If
                Dim DrCB As DataRow = Drs(0)

                Drs = Ds.Tables("SPPISTOLPRD").Table.Select("PIECE='" + PIECE + "' AND ARTICLE='" + _
                Drs(0).Item("ARTICLE").ToString.Replace("'", "''") + "'")
                If Drs.Count = 0 Then
                    General.Message("L'ARTICLE N'EST PAS DANS LA COMMANDE !", True, Nothing, True)
                    Return
                End If
                ' A need at zero means every unit of that article is already prepared.
                If Drs(0).Item("QTE_UN_STOCK") = 0 Then
                    General.Message("L'ARTICLE EST DEJA ENTIEREMENT PREPARE !", True, Nothing, True)
                    Return
                End If
                Drs(0).Item("QTE_UN_STOCK") -= 1
                Ds.SaveDataRow(Drs(0), False)
                ' Deleting the carton row marks it as used, so scanning it again gives the
                ' not-recognised message.
                DrCB.Delete()
                Ds.SaveDataRow(DrCB, True)

                ' The preparation procedure is queued as a query row in SPQUERY, with quotes in
                ' the series doubled.
                Dim NewDrB As DataRow = Ds.Tables("SPQUERY").Table.NewRow
                NewDrB.Item("QUERY") = "EXEC SPPREPAREDI '" & Value & "','" & Replace(PIECE, "'", "''") & "'"
                Ds.Tables("SPQUERY").Table.Rows.Add(NewDrB)
                Ds.SaveDataRow(NewDrB, False)

            Else
                    General.Message("CODE NON RECONNU !", True, Nothing, True)
            End If
        Catch ex As Exception
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the screen to waiting for a series code. It clears the series, the lock and the
    ''' shuttle button, and every series-dependent branch of Scan relies on this reset.
    ''' </summary>
    Private Sub InitSaisie()
        ' The emptied list rather than no source: Mono's grid fails when it takes the focus
        ' without one.
        DG.DataSource = TBCHANGELOC
        DvPiece = Nothing
        PIECE = Nothing
        Drs = Nothing
        Label2.Text = Nothing
        TBCHANGELOC.Clear()
        LblStat.Text = "CODE SERIE"
        BtnShuttle.Visible = False
        _LockVitr = String.Empty
    End Sub
    ''' <summary>
    ''' Returns Def for Nothing or an empty string and -1 for Cancel. Otherwise it swaps the
    ''' separator to the current culture's, so "1.5" becomes 1.5 under a comma culture. On a parse
    ''' error it shows the message and returns Def.
    ''' </summary>
    Private Function ConvertDecimal(ByVal Value As String, ByVal Def As Decimal) As Decimal
        Dim ResultDecimal As Decimal = Def
        If Value = Nothing Then Return ResultDecimal
        Try
            If Value = "Cancel" Then Return -1
            If Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                ResultDecimal = CDec(Value.Replace(".", ",").Trim)
            Else
                ResultDecimal = CDec(Value.Replace(",", "."))
            End If
        Catch ex As Exception
            General.Message(ex.Message, True, Nothing, True)
        End Try
        Return ResultDecimal
    End Function
    Private Sub Btn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSortie.Click
        ' Only the exit button is handled; it resets state before telling the host.
        If sender Is BtnSortie Then
            InitSaisie()
            RaiseEvent ButtonClicked(sender, e)
        End If
    End Sub

    Private Sub Palette_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim I, I1 As Integer
        Select Case e.KeyCode
            Case Keys.Escape
                Btn_Click(BtnSortie, New System.EventArgs)

            Case Keys.Right
                ' Right arrow lets a code be typed instead of scanned; it goes through the same
                ' routing.
                Scan(General.InputBox("CODE BARRE ?", Nothing, Nothing, 0))
            Case Keys.Up
                If DG.CurrentRowIndex > 0 Then
                    I = DG.CurrentRowIndex
                    DG.UnSelect(I)
                    DG.CurrentRowIndex = I - 1
                    DG.Select(DG.CurrentRowIndex)
                End If
            Case Keys.Down
                Dim NbRows As Integer = 0
                ' The grid shows either the series view or the empty change table, so the row
                ' count depends on which one is bound.
                If TypeOf DG.DataSource Is DataView Then
                    NbRows = CType(DG.DataSource, DataView).Count
                ElseIf TypeOf DG.DataSource Is DataTable Then
                    NbRows = CType(DG.DataSource, DataTable).Rows.Count
                End If
                If DG.CurrentRowIndex < NbRows - 1 Then
                    I1 = DG.CurrentRowIndex
                    DG.UnSelect(I1)
                    DG.CurrentRowIndex = I1 + 1
                    DG.Select(DG.CurrentRowIndex)
                End If
            ' Delete is caught but performs no action.
            Case Keys.Delete
        End Select
    End Sub


    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        TBCHANGELOC = New DataTable("CHANGELOC")
        ' Builds the placeholder table that InitSaisie binds when no series is loaded.
        TBCHANGELOC.Columns.Add(New DataColumn("PALETTE", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("LOC", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("QTE", GetType(Decimal)))
        DG.DataSource = TBCHANGELOC

    End Sub
    Private Sub DG_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DG.MouseDown
        Try
            Dim hti As DataGrid.HitTestInfo = DG.HitTest(e.X, e.Y)
            If Not hti Is Nothing Then
                Dim Row As Integer = hti.Row
                ' Clicks act only while the series view is bound. The row's article is passed to
                ' Scan as if it had been scanned, so it is routed by its shape like any other
                ' code.
                If DG.DataSource Is DvPiece Then
                    If Row >= 0 And Row < DvPiece.Count Then
                        Label2.Text = General.IsNull(DvPiece.Item(Row).Item("LIBELLE"), "")
                        Scan(DvPiece.Item(Row).Item("ARTICLE"))
                    End If
                End If
            End If
        Catch ex As Exception
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Sub

    Private Sub BtnTerm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnTerm.Click
        ' Sends the accumulated changes to the server, then starts a new series.
        Ds.SaveServer()
        InitSaisie()
    End Sub

    ''' <summary>
    ''' Sends needs to the shuttle: all remaining needs of the series located at SHUTTLE, or only
    ''' the article tagged from the last stock enquiry.
    ''' </summary>
    Private Sub BtnShuttle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnShuttle.Click
        If General.Message("ENVOYER TOUTE LA COMMANDE ?", False, Nothing, True) = Windows.Forms.DialogResult.Yes Then
            DvPiece.RowFilter = "PIECE='" & PIECE & "' AND QTE_UN_STOCK>0 AND LOC='SHUTTLE'"
        Else
            DvPiece.RowFilter = "PIECE='" + PIECE + "' AND QTE_UN_STOCK>0 AND ARTICLE='" + BtnShuttle.Tag + "'"
        End If

        LblStat.Text = PIECE + IIf(DvPiece.Count > 0, " SHUTTLE", "")
        Dim NewDr As DataRow
        ' Walks backwards because zeroing a need drops its row from the view, which is filtered on
        ' QTE_UN_STOCK>0; a forward loop would skip rows.
        For i As Integer = DvPiece.Count - 1 To 0 Step -1
            NewDr = Ds.Tables("SPLocStockTb").Table.NewRow
            NewDr("PALETTE") = "SHUTTLE"
            NewDr("ISNEW") = True
            NewDr("LOC") = ""
            ' Each remaining need becomes a negative SHUTTLE movement for the series, and the need
            ' is then set to zero.
            NewDr("QTE_UN_STOCK") = -DvPiece.Item(i).Row.Item("QTE_UN_STOCK")
            NewDr.Item("ARTICLE") = DvPiece.Item(i)("ARTICLE")
            NewDr.Item("REF_INTERNE") = PIECE
            NewDr("TERM") = False
            Ds.Tables("SPLocStockTb").Table.Rows.Add(NewDr)
            Ds.SaveDataRow(NewDr, False)
            With DvPiece.Item(i)
                .Row("QTE_UN_STOCK") = 0
                Ds.SaveDataRow(.Row, False)
            End With
        Next
        ' Restores the normal filter, which was narrowed to the shuttle selection above.
        DvPiece.RowFilter = "PIECE='" & PIECE & "' AND QTE_UN_STOCK>0"

    End Sub
End Class
