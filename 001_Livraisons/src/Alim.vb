' Records stock feeds from a handheld scanning screen. Scans of bacs, articles, glazing locations
' and containers are chained into movement rows saved through General.Ds. Scan classifies each
' code by its shape and steps through a small state machine held in the fields. A bac or article
' scan loads the candidate stock rows into Drs and the grid, and the next container scan (or the
' shuttle button) books the quantity. A glazing location scan instead sets _LockVitr, which
' redirects later article and container scans to that location. InitSaisie ends every finished,
' cancelled or rejected entry, and a bac's rupture flag is set or cleared through queued SQL rows.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math

Public Class Alim
    Implements IScanable
    Dim ValScan As Mess
    Dim SqlCd As SqlCommand

    ''' <summary>
    ''' Grid source for an article's candidate stock rows (container, location, quantity). It is
    ''' created in New and refilled on each article selection.
    ''' </summary>
    Dim TBCHANGELOC As DataTable
    ''' <summary>
    ''' Grid source for a glazing location listing. Each stock row there produces two lines: the
    ''' article with its quantity, then its designation.
    ''' </summary>
    Dim TBAJUST As DataTable

    Public Event ButtonClicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Implements IScanable.ButtonClicked
    ''' <summary>
    ''' Glazing location code from the last V scan; empty means glazing mode is off. While it is
    ''' set, article scans offer a direct load into it and container scans book into it.
    ''' </summary>
    Dim _LockVitr As String

    ''' <summary>
    ''' Pending selection. It is non-Nothing between a bac or article scan and its container scan,
    ''' so a new bac or article scan is refused while it is set, and a container scan is refused
    ''' while it is Nothing outside glazing mode.
    ''' </summary>
    Dim Drs() As DataRow
    ''' <summary>
    ''' SPBACSTOCK row of the scanned bac. It decides the serial-code prompt, direct consumption,
    ''' FUSION and the rupture updates.
    ''' </summary>
    Dim DrBac As DataRow
    Dim DrArt As DataRow
    ''' <summary>
    ''' Positive movement row prepared before the container scan. It is saved only in direct
    ''' consumption or glazing mode; otherwise it only passes REF_INTERNE to the outgoing row.
    ''' </summary>
    Dim DrLocStock As DataRow

    Public Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain
        ' The host forwards key presses here, so they get the same handling as when this control
        ' has focus.
        Palette_KeyDown(sender, e)
    End Sub

    Public Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load
        ' The parameters are ignored; loading only resets the entry state.
        InitSaisie()
    End Sub



    ''' <summary>
    ''' Clears every pending selection and glazing mode, and rebinds the article grid with its large
    ''' font. The next scan therefore starts again at the bac, article or glazing step.
    ''' </summary>
    Private Sub InitSaisie()
        DrBac = Nothing
        DrLocStock = Nothing
        DrArt = Nothing
        Drs = Nothing
        TBCHANGELOC.Clear()
        DG.Font = New Font("Arial", 14, FontStyle.Bold)
        DG.DataSource = TBCHANGELOC
        LblStat.Text = "CODE BAC OU V..."
        BtnShuttle.Visible = False
        BtnRupture.Visible = False
        _LockVitr = String.Empty
    End Sub

    
    ''' <summary>
    ''' Returns Def for Nothing and -1 for "Cancel". Otherwise it turns the separator into the
    ''' current culture's before the implicit string-to-Decimal conversion; with a "," culture,
    ''' "3.5" becomes "3,5" and yields 3.5. A failed conversion shows the error and leaves the
    ''' result at Def, because the assignment never completes.
    ''' </summary>
    Private Function ConvertDecimal(ByVal Value As String, ByVal Def As Decimal) As Decimal
        ConvertDecimal = Def
        If Value = Nothing Then Exit Function
        Try
            If Value = "Cancel" Then
                Return -1
            Else
                If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                    ConvertDecimal = Value.Replace(".", ",").Trim
                Else
                    ConvertDecimal = Value.Replace(",", ".")
                End If
            End If
        Catch ex As Exception
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Function

    ''' <summary>
    ''' Exceptions raised anywhere below are only displayed, so the entry state stays as it was when
    ''' the error occurred.
    ''' </summary>
    Public Sub Scan(ByVal Value As String) Implements IScanable.Scan
        Try
            If Value = Nothing Then Return
            If Value = "Cancel" Then Return
            Value = Value.ToUpper()

            ' VB gives And precedence over Or, so this reads as (four digits) or (seven
            ' non-numeric characters, no hyphen, not SHUTTLE). SHUTTLE has seven letters but is
            ' excluded so it reaches the container branch. For example, "1234" is a bac and
            ' "ABC1234" is an article.
            If Value.Length = 4 And IsNumeric(Value) _
               Or Value.Length = 7 And Not IsNumeric(Value) And Value.IndexOf("-") = -1 And Value <> "SHUTTLE" Then 'code bac OU code article OU shuttle
                'RECHERCHE DU STOCK CORRESPONDANT
                If Not Drs Is Nothing Then
                    General.Message("VOUS N'AVEZ PAS VALIDE LA DERNIERE SAISIE!", True, Nothing, True)
                    Return
                End If
                If Value.Length = 4 And IsNumeric(Value) Then 'code bac
                    ' Bacs are matched on CB, and only the first matching row is used.
                    Drs = General.Ds.Tables("SPBACSTOCK").Table.Select("CB='" & Value & "'")
                    If Drs.Count = 0 Then
                        General.Message("LE BAC N'EST PAS RECONNU!", True, Nothing, True)
                        InitSaisie()
                        Return
                    End If

                    DrBac = Drs(0)
                    ' The rupture button is offered only once a bac is known, because
                    ' BtnRupture_Click acts on DrBac.
                    BtnRupture.Visible = True

                    ' The bac's stock is reloaded before it is read, so the theoretical quantity
                    ' is current. ISNEW=0 keeps stored rows and leaves out movements added in this
                    ' session.
                    General.Ds.RefreshStock(Value, "PALETTE")
                    Drs = General.Ds.Tables("SPLocStockTb").Table.Select("PALETTE='" & Value & "' AND ISNEW=0")

                    If Drs.Count > 0 Then
                        'saisie ajustement sur le stock du bac initialisé au stock theorique
                        Dim rep As String = General.InputBox("QUANTITE RESTANTE DANS LE BAC ?", CType(Drs(0)("QTE_UN_STOCK"), Integer).ToString(), Nothing, 0)
                        rep = General.ConvertLocal(rep)
                        Do
                            If rep = "Cancel" Then
                                General.Message("SAISIE ANNULEE!", True, Nothing, True)
                                InitSaisie()
                                Return
                            ElseIf rep = "" OrElse Not IsNumeric(rep) Then
                                rep = General.InputBox("QUANTITE RESTANTE DANS LE BAC ?", CType(Drs(0)("QTE_UN_STOCK"), Integer).ToString(), Nothing, 0)
                                rep = General.ConvertLocal(rep)
                            ElseIf CInt(rep) <> CType(Drs(0)("QTE_UN_STOCK"), Integer).ToString() Then
                                '________________________________________________MODIFICATION DU STOCK
                                DrLocStock = General.Ds.Tables("SPLocStockTb").Table.NewRow()
                                General.Ds.Tables("SPLocStockTb").Table.Columns("ISNEW").ReadOnly = False
                                General.Ds.Tables("SPLocStockTb").Table.Columns("REF_INTERNE").ReadOnly = False
                                General.Ds.Tables("SPLocStockTb").Table.Columns("TERM").ReadOnly = False

                                DrLocStock("PALETTE") = Value
                                DrLocStock("ISNEW") = True
                                DrLocStock("ARTICLE") = DrBac("ARTICLE")
                                DrLocStock("LOC") = DrBac("LOC")
                                ' The difference is written, not the count: theoretical 10 with 7
                                ' entered writes -3, and 12 entered writes +2. An equal answer
                                ' writes nothing.
                                DrLocStock("QTE_UN_STOCK") = CInt(rep) - CInt(Drs(0)("QTE_UN_STOCK"))
                                General.Ds.Tables("SPLocStockTb").Table.Rows.Add(DrLocStock)
                                General.Ds.SaveDataRow(DrLocStock, False)
                                Exit Do
                            Else
                                Exit Do
                            End If
                        Loop
                    End If
                    ' Drs now holds the bac's article rows. The shared article step below treats
                    ' them as if that article had been scanned, and they also mark the entry as
                    ' pending.
                    Drs = General.Ds.Tables("ARTICLE").Table.Select("ARTICLE='" & DrBac("ARTICLE").ToString().Replace("'", "''") & "'")

                    ' A direct load is offered only for bacs flagged CONSODIRECT whose LOC starts
                    ' with "P".
                    If General.IsNull(DrBac("CONSODIRECT"), False) _
                        And General.IsNull(DrBac("LOC"), "").ToString().StartsWith("P") Then
                        'RECHERCHE DU STOCK CORRESPONDANT
                        If General.Message("CHARGER LE BAC EN DIRECT ?", False, Nothing, True) = System.Windows.Forms.DialogResult.Yes Then
                            Dim repa As String = General.InputBox("QUANTITE ?", Nothing, Nothing, 0)
                            repa = General.ConvertLocal(repa)
                            Do
                                If repa = "Cancel" Then
                                    General.Message("SAISIE ANNULEE!", True, Nothing, True)
                                    InitSaisie()
                                    Return
                                ElseIf repa = "" OrElse Not IsNumeric(repa) Then
                                    repa = General.InputBox("QUANTITE ?", Nothing, Nothing, 0)
                                    repa = General.ConvertLocal(repa)
                                Else
                                    Exit Do
                                End If
                            Loop

                            DrLocStock = General.Ds.Tables("SPLocStockTb").Table.NewRow()
                            General.Ds.Tables("SPLocStockTb").Table.Columns("ISNEW").ReadOnly = False
                            General.Ds.Tables("SPLocStockTb").Table.Columns("REF_INTERNE").ReadOnly = False
                            General.Ds.Tables("SPLocStockTb").Table.Columns("TERM").ReadOnly = False

                            DrLocStock("PALETTE") = Value
                            DrLocStock("ISNEW") = True
                            DrLocStock("ARTICLE") = DrBac("ARTICLE")
                            DrLocStock("LOC") = DrBac("LOC")
                            ' The whole entered quantity goes to the bac as a positive row with no
                            ' matching outflow. The rupture is then cleared and the entry ends.
                            DrLocStock("QTE_UN_STOCK") = repa
                            General.Ds.Tables("SPLocStockTb").Table.Rows.Add(DrLocStock)
                            General.Ds.SaveDataRow(DrLocStock, False)
                            Derupt()
                            InitSaisie()
                            Return
                        End If
                    End If
                Else ' code article
                    'RECHERCHE DU STOCK CORRESPONDANT
                    General.Ds.RefreshStock(Value, "ARTICLE")
                    Drs = General.Ds.Tables("ARTICLE").Table.Select("ARTICLE='" & Value.Replace("'", "''") & "'")
                    ' In glazing mode the article can be loaded straight into the locked location
                    ' instead of being taken from a container.
                    If _LockVitr <> Nothing Then
                        'RECHERCHE DU STOCK CORRESPONDANT
                        If General.Message("CHARGER LA LOCALISATION VITRAGE EN DIRECT ?", False, Nothing, True) = System.Windows.Forms.DialogResult.Yes Then
                            Dim rep As String = General.InputBox("QUANTITE ?", Nothing, Nothing, 0)
                            rep = General.ConvertLocal(rep)
                            Do
                                If rep = "Cancel" Then
                                    General.Message("SAISIE ANNULEE!", True, Nothing, True)
                                    InitSaisie()
                                    Return
                                ElseIf rep = "" OrElse Not IsNumeric(rep) Then
                                    rep = General.InputBox("QUANTITE ?", Nothing, Nothing, 0)
                                    rep = General.ConvertLocal(rep)
                                Else
                                    Exit Do
                                End If
                            Loop

                            DrLocStock = General.Ds.Tables("SPLocStockTb").Table.NewRow()
                            General.Ds.Tables("SPLocStockTb").Table.Columns("ISNEW").ReadOnly = False
                            General.Ds.Tables("SPLocStockTb").Table.Columns("REF_INTERNE").ReadOnly = False
                            General.Ds.Tables("SPLocStockTb").Table.Columns("TERM").ReadOnly = False

                            ' PALETTE "VITRAGE" marks movements into a glazing location.
                            DrLocStock("PALETTE") = "VITRAGE"
                            DrLocStock("ISNEW") = True
                            DrLocStock("ARTICLE") = Value
                            DrLocStock("LOC") = _LockVitr
                            DrLocStock("QTE_UN_STOCK") = rep

                            General.Ds.Tables("SPLocStockTb").Table.Rows.Add(DrLocStock)
                            General.Ds.SaveDataRow(DrLocStock, False)
                            InitSaisie()
                            Return
                        End If
                    End If
                End If

                ' Shared article step, reached from both a bac scan and a direct article scan.
                If Drs.Count = 0 Then
                    General.Message("L'ARTICLE N'EST PAS RECONNU!", True, Nothing, True)
                    InitSaisie()
                    Return
                End If
                DrArt = Drs(0)

                ' Without a bac, only articles whose LOCALISATION is SHUTTLE can be fed.
                If General.IsNull(DrArt("LOCALISATION"), "") <> "SHUTTLE" And DrBac Is Nothing Then
                    General.Message("VEUILLEZ SCANNER UN BAC OU UN ARTICLE SHUTTLE !", True, Nothing, True)
                    InitSaisie()
                    Return
                End If
                General.Ds.RefreshStock(DrArt("ARTICLE").ToString(), "ARTICLE")
                ' Rows are sorted by ascending quantity, so the preselected first grid row is the
                ' smallest positive stock; containers holding 3 and 20 list the 3 first.
                Drs = General.Ds.Tables("SPLocStockTb").Table.Select("ARTICLE='" & DrArt("ARTICLE").ToString().Replace("'", "''") & "' AND ISNEW=0 AND QTE_UN_STOCK>0", "QTE_UN_STOCK")

                If Drs.Length > 0 Then
                    TBCHANGELOC.Rows.Clear()
                    Dim Shuttle As Boolean = False
                    For i As Integer = 0 To Drs.Length - 1
                        Dim Dr = TBCHANGELOC.NewRow()
                        Dr("LOC") = Drs(i)("LOC")
                        ' A single SHUTTLE location anywhere in the list is enough to show the
                        ' shuttle button.
                        If Dr("LOC") = "SHUTTLE" Then Shuttle = True
                        Dr("QTE") = Drs(i)("QTE_UN_STOCK")
                        Dr("PALETTE") = Drs(i)("PALETTE")
                        TBCHANGELOC.Rows.Add(Dr)
                    Next
                    If Shuttle = True Then BtnShuttle.Visible = True
                    DG.Select(0)
                Else
                    ' With no positive stock and a bac, the operator may declare the rupture at
                    ' once (which also resets); otherwise the entry is dropped.
                    If Not DrBac Is Nothing Then
                        If General.Message("PAS DE STOCK !" & vbCrLf & "VALIDER LA RUPTURE ?", False, Nothing, True) = System.Windows.Forms.DialogResult.Yes Then
                            BtnRupture_Click(BtnRupture, New System.EventArgs())
                        Else
                            InitSaisie()
                        End If
                    Else
                        General.Message("PAS DE STOCK !", True, Nothing, True)
                        InitSaisie()
                    End If
                    Return
                End If
                ' The positive row is prepared now so the serial code can be captured before the
                ' container scan. It is not added to the table here.
                DrLocStock = General.Ds.Tables("SPLocStockTb").Table.NewRow()
                General.Ds.Tables("SPLocStockTb").Table.Columns("ISNEW").ReadOnly = False
                General.Ds.Tables("SPLocStockTb").Table.Columns("REF_INTERNE").ReadOnly = False
                General.Ds.Tables("SPLocStockTb").Table.Columns("TERM").ReadOnly = False

                ' Without a bac, PALETTE is "SHUTTLE"; with a bac it takes the scanned code.
                DrLocStock("PALETTE") = IIf(DrBac Is Nothing, "SHUTTLE", Value)
                DrLocStock("ISNEW") = True
                DrLocStock("ARTICLE") = DrArt("ARTICLE")
                If Not DrBac Is Nothing Then
                    ' ALIMSSENS bacs require a serial code of seven characters starting with "L".
                    ' Invalid answers silently re-prompt until a valid code or Cancel is entered.
                    If General.IsNull(DrBac("ALIMSSENS"), False) Then
                        Dim RepL As String
                        Do
                            RepL = General.InputBox("CODE SERIE ?", Nothing, Nothing, 0)
                            If RepL = "Cancel" Then
                                General.Message("SAISIE ANNULEE!", True, Nothing, True)
                                InitSaisie()
                                Return
                            ElseIf RepL = "" OrElse RepL.Length <> 7 OrElse Not RepL.StartsWith("L") Then
                            Else
                                DrLocStock("REF_INTERNE") = RepL
                                Exit Do
                            End If
                        Loop
                    End If
                End If
                ' Drs still holds the stock rows, which keeps the entry pending until the
                ' container code arrives.
                LblStat.Text = DrArt("ARTICLE") + " : " + General.IsNull(DrArt("LOCALISATION"), "") + vbCrLf + DrArt("DESIGNATION") + vbCrLf + "CODE CONTENANT ?"
            ElseIf Value.Length = 5 And Value.StartsWith("V") Then 'code VITRAGE
                LblStat.Text = Value & vbCrLf & "CODE CONTENANT ?"
                _LockVitr = Value
                General.Ds.RefreshStock(Value, "LOC")
                ' Lists everything in that location with positive stock, smallest quantity first.
                Drs = General.Ds.Tables("SPLocStockTb").Table.Select("LOC='" & Value.Replace("'", "''") & "' AND ISNEW=0 AND QTE_UN_STOCK>0", "QTE_UN_STOCK") 'TABLEAU DES VERRES PAR LOCALISATION VITRAGE
                TBAJUST.Rows.Clear()
                If Drs.Length > 0 Then
                    For i As Integer = 0 To Drs.Length - 1
                        Dim Dr As DataRow
                        Dr = TBAJUST.NewRow()
                        Dr("ARTICLE") = Drs(i)("ARTICLE")
                        Dr("QTE") = Drs(i)("QTE_UN_STOCK")
                        ' Both lines built for a stock row carry the same ARTICLE, so tapping
                        ' either one in DG_MouseDown picks the same article.
                        Dr("LIBELLE") = Dr("ARTICLE") + " : " + CType(Drs(i)("QTE_UN_STOCK"), Integer).ToString()
                        TBAJUST.Rows.Add(Dr)

                        Dr = TBAJUST.NewRow()
                        Dr("ARTICLE") = Drs(i)("ARTICLE")
                        Dr("QTE") = Drs(i)("QTE_UN_STOCK")
                        Dr("LIBELLE") = General.Ds.Tables("ARTICLE").Table.Select("ARTICLE='" & Drs(i)("ARTICLE").ToString().Replace("'", "''") & "'")(0)("DESIGNATION").ToString().Replace("Vitrage ", "")
                        TBAJUST.Rows.Add(Dr)
                    Next
                    DG.Font = New Font("Arial", 10, FontStyle.Bold)
                    DG.DataSource = TBAJUST
                    DG.Select(0)
                End If
                ' Drs is cleared so the next article or container scan is not refused as a pending
                ' entry.
                Drs = Nothing
            ElseIf Value.Length = 8 And IsNumeric(Value) Or Value = "SHUTTLE" Then
                ' A container needs either a pending article selection or glazing mode.
                If Drs Is Nothing And _LockVitr = String.Empty Then
                    General.Message("SCANNEZ LE BAC AVANT LE CONTENANT !", True, Nothing, True)
                    Return
                End If
                ' In glazing mode the container itself determines the article: its first stored
                ' stock row supplies DrArt.
                If _LockVitr <> String.Empty And Value <> "SHUTTLE" Then 'code palette VITRAGE ##################################
                    General.Ds.RefreshStock(Value, "PALETTE")
                    Drs = General.Ds.Tables("SPLocStockTb").Table.Select("PALETTE='" & Value.Replace("'", "''") & "' AND ISNEW=0")
                    If Drs.Count = 0 Then
                        General.Message("LE CONTENANT " & Value & " N'EXISTE PAS !", True, Nothing, True)
                        InitSaisie()
                        Return
                    End If
                    DrArt = General.Ds.Tables("ARTICLE").Table.Select("ARTICLE='" & Drs(0)("ARTICLE").ToString().Replace("'", "''") & "'")(0)

                    DrLocStock = General.Ds.Tables("SPLocStockTb").Table.NewRow()
                    General.Ds.Tables("SPLocStockTb").Table.Columns("ISNEW").ReadOnly = False
                    General.Ds.Tables("SPLocStockTb").Table.Columns("REF_INTERNE").ReadOnly = False
                    General.Ds.Tables("SPLocStockTb").Table.Columns("TERM").ReadOnly = False

                    DrLocStock("PALETTE") = "VITRAGE"
                    DrLocStock("ISNEW") = True
                    DrLocStock("ARTICLE") = DrArt("ARTICLE")
                    '#########################################################################################
                Else 'code palette 
                    General.Ds.RefreshStock(DrArt("ARTICLE").ToString(), "ARTICLE")
                    ' Outside glazing mode the container must hold the current article; both
                    ' columns must match.
                    Drs = General.Ds.Tables("SPLocStockTb").Table.Select("ARTICLE='" & DrArt("ARTICLE").ToString().Replace("'", "''") & "' AND PALETTE='" & Value & "' AND ISNEW=0")
                End If
                If Drs.Count = 0 Then
                    General.Message("L'ARTICLE NE CORRESPOND PAS OU " & vbCrLf & "LE CONTENANT " & Value & " N'EXISTE PAS !", True, Nothing, True)
                    InitSaisie()
                    Return
                End If
                Dim stock As Integer = CType(Drs(0)("QTE_UN_STOCK"), Integer)

                Dim QTE As String
                Dim term As Boolean

                ' A shuttle entry always asks for the quantity.
                If Value = "SHUTTLE" Then '*********************ENTRE SHUTTLE
Qt1:
                    QTE = General.InputBox("QUANTITE ?", Nothing, Nothing, 0)
                    QTE = General.ConvertLocal(QTE)
                    Do
                        If QTE = "Cancel" Then
                            General.Message("SAISIE ANNULEE!", True, Nothing, True)
                            InitSaisie()
                            Return
                        ElseIf QTE = "" OrElse Not IsNumeric(QTE) Then
                            GoTo Qt1
                        Else
                            Exit Do
                        End If
                    Loop
                Else
                    ' Otherwise the operator is offered the container's full stock. Yes leads to a
                    ' second confirmation; No, or declining that confirmation, jumps to the manual
                    ' quantity prompt.
                    If General.Message("CONSOMMER TOUTE LA QUANTITE " & stock.ToString() & " ?", False, Nothing, False) = System.Windows.Forms.DialogResult.No Then
Qt2:
                        QTE = General.InputBox("QUANTITE ?", Nothing, Nothing, 0)
                        QTE = General.ConvertLocal(QTE)
                        Do
                            If QTE = "Cancel" Then
                                General.Message("SAISIE ANNULEE!", True, Nothing, True)
                                InitSaisie()
                                Return
                            ElseIf QTE = "" OrElse Not IsNumeric(QTE) Then
                                GoTo Qt2
                            Else
                                Exit Do
                            End If
                        Loop

                    Else ' CONSOMMATION TOTALE DU STOCK
                        ' QTE takes the container's full stock as text, decimals included.
                        QTE = CDbl(Drs(0)("QTE_UN_STOCK"))
                        If General.Message("CONFIRMEZ VOUS CONSOMMER TOUTE LA QUANTITE " & QTE & " ?", False, Nothing, False) = System.Windows.Forms.DialogResult.No Then
                            GoTo Qt2
                        Else
                            term = True
                        End If
                    End If
                End If

                ' term marks the container as emptied. With stock 12, a QTE of 12 sets it
                ' directly, and 15 sets it after the excess is confirmed. A QTE of 5 leaves it
                ' unset until the empty-container question.
                If CInt(QTE) > stock Then
                    If General.Message("LA QUANTITE EST SUPERIEURE A CELLE EN STOCK !" & vbCrLf & "CONTINUER ?", False, Nothing, True) = System.Windows.Forms.DialogResult.No Then
                        InitSaisie()
                        Return
                    Else
                        term = True
                    End If
                Else
                    If CDbl(QTE) = stock Then
                        term = True
                    End If
                End If
                If Value <> "SHUTTLE" Then
                    If term = False Then
                        ' Declaring a container empty takes two confirmations, because term zeroes
                        ' and deletes its stock row.
                        If General.Message("LE CONTENANT EST-IL VIDE ?", False, Nothing, False) = System.Windows.Forms.DialogResult.Yes Then
                            If General.Message("CONFIRMEZ VOUS QUE LE CONTENANT EST-IL VIDE ?", False, Nothing, False) = System.Windows.Forms.DialogResult.Yes Then
                                term = True
                            End If
                        End If
                    End If
                End If

                Dim CB As String = String.Empty
                ' A shuttle entry books its outflow on the bac's CB as the location; without a bac
                ' that location stays empty.
                If Value = "SHUTTLE" AndAlso Not DrBac Is Nothing Then
                    CB = DrBac("CB")
                End If
                'SORTIE DE LA PALETTE OU ENTREE SHUTTLE
                Dim DrOut As DataRow = General.Ds.Tables("SPLocStockTb").Table.NewRow()

                DrOut("PALETTE") = Value
                DrOut("ISNEW") = True
                DrOut("LOC") = IIf(Value = "SHUTTLE", CB, Drs(0)("LOC"))

                DrOut("QTE_UN_STOCK") = -CDbl(QTE)
                DrOut("REF_INTERNE") = DrLocStock("REF_INTERNE")
                DrOut("ARTICLE") = DrArt("ARTICLE")
                DrOut("TERM") = term

                ' FUSION is set when an article located in SHUTTLE is fed into a bac from an
                ' ordinary container.
                If General.IsNull(DrArt("LOCALISATION"), "") = "SHUTTLE" _
                    And Not DrBac Is Nothing And Not Value = "SHUTTLE" Then
                    General.Ds.Tables("SPLocStockTb").Table.Columns("FUSION").ReadOnly = False
                    DrOut("FUSION") = True
                End If
                Dim Conso As Boolean = False
                If Not DrBac Is Nothing Then
                    ' Direct consumption needs both flags off on the bac. CONSODIRECT alone only
                    ' enables the direct-load offer at the bac scan.
                    If Not General.IsNull(DrBac("CONSODIRECT"), False) And Not General.IsNull(DrBac("ALIMSSENS"), False) Then
                        Conso = True
                    End If
                End If
                ' A glazing location takes the positive row instead, below.
                If Conso And _LockVitr = String.Empty Then
                    'EXISTE T-IL UNE LOCALISATION SUR LA PISTE DU BAC SINON LE JETTER
                    If IsDBNull(DrBac("LOC")) Then
                        General.Message("LE BAC N'A PAS DE LOCALISATION OU IL DEVRAIT ETRE COCHE CONSO DIRECTE !" & vbCrLf & "SAISIE ANNULEE", True, Nothing, True)
                        InitSaisie()
                        Return
                    End If
                    'CONSOMMATION DIRECTE SUR L'OF
                    DrLocStock("LOC") = DrBac("LOC")
                    DrLocStock("QTE_UN_STOCK") = QTE
                    General.Ds.Tables("SPLocStockTb").Table.Rows.Add(DrLocStock)
                    General.Ds.SaveDataRow(DrLocStock, False)

                End If

                ' In glazing mode the positive row goes to the locked location.
                If _LockVitr <> String.Empty Then
                    DrLocStock("LOC") = _LockVitr
                    DrLocStock("QTE_UN_STOCK") = QTE
                    General.Ds.Tables("SPLocStockTb").Table.Rows.Add(DrLocStock)
                    General.Ds.SaveDataRow(DrLocStock, False)
                End If
                ' The outflow is always saved, after any positive row.
                General.Ds.Tables("SPLocStockTb").Table.Rows.Add(DrOut)
                General.Ds.SaveDataRow(DrOut, False)

                ' The source stock row is then updated. An emptied container is zeroed and
                ' deleted; otherwise the quantity is decremented, so 12 minus 5 leaves 7.
                If term Then
                    Drs(0)("QTE_UN_STOCK") = 0
                    Drs(0).Delete()
                Else
                    Drs(0)("QTE_UN_STOCK") -= QTE
                End If
                General.Ds.SaveDataRow(Drs(0), True)

                ' A completed feed clears the bac's rupture.
                Derupt()

                InitSaisie()
            Else
                General.Message("CODE NON RECONNU !", True, Nothing, True)
            End If
        Catch ex As Exception
            General.Message(ex.Message, True, Nothing, True)
        End Try


    End Sub

    ''' <summary>
    ''' Both grid tables are built here, before Load calls InitSaisie, which clears TBCHANGELOC.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        TBCHANGELOC = New DataTable("CHANGELOC")
        TBCHANGELOC.Columns.Add(New DataColumn("PALETTE", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("LOC", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("QTE", GetType(Decimal)))
        DG.DataSource = TBCHANGELOC

        TBAJUST = New DataTable("TBAJUST")
        TBAJUST.Columns.Add(New DataColumn("ARTICLE", GetType(String)))
        TBAJUST.Columns.Add(New DataColumn("QTE", GetType(Decimal)))
        TBAJUST.Columns.Add(New DataColumn("LIBELLE", GetType(String)))
    End Sub

    ''' <summary>
    ''' The exit button resets the entry and then notifies the host through ButtonClicked.
    ''' </summary>
    Private Sub Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSortie.Click
        If sender Is BtnSortie Then
            InitSaisie()
            RaiseEvent ButtonClicked(sender, e)
        End If
    End Sub


    ''' <summary>
    ''' Escape exits and Right opens manual barcode entry through the same Scan. Up and Down move
    ''' the grid selection within its bounds.
    ''' </summary>
    Private Sub Palette_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Btn_Click(BtnSortie, New System.EventArgs())
            Case Keys.Right
                Scan(General.InputBox("CODE BARRE ?", Nothing, Nothing, 0))
            Case Keys.Up
                If DG.CurrentRowIndex > 0 Then
                    Dim Sel As Integer = DG.CurrentRowIndex
                    DG.UnSelect(Sel)
                    DG.CurrentRowIndex = Sel - 1
                    DG.Select(DG.CurrentRowIndex)
                End If
            Case Keys.Down
                ' The bound comes from whichever table is bound at the moment, since DG switches
                ' between TBCHANGELOC and TBAJUST.
                If DG.CurrentRowIndex < CType(DG.DataSource, DataTable).Rows.Count - 1 Then
                    Dim Sel As Integer = DG.CurrentRowIndex
                    DG.UnSelect(Sel)
                    DG.CurrentRowIndex = Sel + 1
                    DG.Select(DG.CurrentRowIndex)
                End If
            Case Keys.Delete

        End Select

    End Sub


    ''' <summary>
    ''' Equivalent to scanning the container code SHUTTLE.
    ''' </summary>
    Private Sub BtnShuttle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnShuttle.Click
        Scan("SHUTTLE")
    End Sub

    Private Sub DG_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DG.MouseDown
        ' Tapping a row acts only in glazing mode. After confirmation it rescans that article,
        ' which leads to the direct glazing-load offer.
        If _LockVitr <> Nothing Then
            Dim Row As Integer = DG.HitTest(e.X, e.Y).Row
            If Row >= 0 And Row < TBAJUST.Rows.Count Then
                Dim VerreRef As String = TBAJUST.Rows(Row)("ARTICLE")
                Dim Libelle As String = General.Ds.Tables("ARTICLE").Table.Select("ARTICLE='" & VerreRef.Replace("'", "''") & "'")(0)("DESIGNATION")
                Dim Diag As DialogResult = General.Message(VerreRef & vbCrLf & Libelle, False, Nothing, True)
                If Diag = System.Windows.Forms.DialogResult.Yes Then
                    Scan(VerreRef)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Queues an UPDATE through an SPQUERY row that clears the rupture flag and date for the bac's
    ''' CB, with quotes in CB doubled. It does nothing without a bac.
    ''' </summary>
    Private Sub Derupt()
        'Annuler la rupture du bac
        If Not DrBac Is Nothing Then
            Dim drUpt = General.Ds.Tables("SPQUERY").Table.NewRow()

            drUpt("QUERY") = "UPDATE SPBACSTOCK SET RUPTURE=0,DTRUPTURE=NULL WHERE CB='" & DrBac("CB").ToString().Replace("'", "''") & "'"
            General.Ds.Tables("SPQUERY").Table.Rows.Add(drUpt)
            General.Ds.SaveDataRow(drUpt, False)
        End If
    End Sub
    ''' <summary>
    ''' Sets the bac's rupture flag with the server date. The entry is reset even when no bac is
    ''' held.
    ''' </summary>
    Private Sub BtnRupture_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRupture.Click
        'Valider la rupture du bac
        If Not DrBac Is Nothing Then
            Dim drUpt = General.Ds.Tables("SPQUERY").Table.NewRow()

            drUpt("QUERY") = "UPDATE SPBACSTOCK SET RUPTURE=1,DTRUPTURE=GETDATE() WHERE CB='" & DrBac("CB").ToString().Replace("'", "''") & "'"
            General.Ds.Tables("SPQUERY").Table.Rows.Add(drUpt)
            General.Ds.SaveDataRow(drUpt, False)
        End If
        InitSaisie()
    End Sub

End Class
