' Consumes stock directly from a scanning terminal. A scanned code either locks a location
' starting with "V" and lists its articles, or names a container (or, under a locked location, an
' article) whose stock row is then consumed. Scan finds rows through Ds.RefreshStock and the
' SPLocStockTb table, asks for the quantity, saves a negative movement row, then updates or
' deletes the source row. _LockVitr and Drs carry state from one scan to the next, and InitSaisie
' clears both. Key presses and grid taps feed back into Scan.
Imports System.Data.SqlServerCe
Public Class ConsDirecte
    Implements IScanable
    Private ValScan As Mess
    Private SqlCd As SqlClient.SqlCommand
    ''' <summary>
    ''' Empty three-column table shown while no location is locked; InitSaisie clears it and binds
    ''' it again.
    ''' </summary>
    Private TBCHANGELOC As DataTable
    ''' <summary>
    ''' Article list of the locked location, holding two grid rows per stock row.
    ''' </summary>
    Private TBAJUST As DataTable
   
    Public Event ButtonClicked As IScanable.ButtonClickedEventHandler Implements IScanable.ButtonClicked


    Public Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain
        Palette_KeyDown(sender, e)
    End Sub
    ''' <summary>
    ''' The three parameters are ignored; loading only resets the screen.
    ''' </summary>
    Public Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load
        InitSaisie()
    End Sub
    ''' <summary>
    ''' Location locked by the last "V" scan; empty means the next code is read as a container.
    ''' </summary>
    Private _LockVitr As String
    ''' <summary>
    ''' Rows from the latest stock lookup; only Drs(0) is consumed.
    ''' </summary>
    Private Drs As DataRow()
    Public Sub Scan(ByVal Value As String) Implements IScanable.Scan
        Try
            If Value = Nothing Then Exit Sub
            If Value = "Cancel" Then Exit Sub
            Value = Value.ToUpper
            ' Five characters starting with "V" lock a location and list what it holds.
            If Value.Length = 5 And Value.StartsWith("V") Then
                _LockVitr = Value
                LblStat.Text = "CODE ARTICLE ?"
                Ds.RefreshStock(Value, "LOC")
                ' Only existing rows (ISNEW=0) with positive stock are kept, sorted by ascending
                ' quantity.
                Drs = Ds.Tables("SPLocStockTb").Table.Select("LOC='" + Value.Replace("'", "''") + "' AND ISNEW=0 AND QTE_UN_STOCK>0", "QTE_UN_STOCK")
                TBAJUST.Rows.Clear()
                If Drs.Length > 0 Then
                    ' Each stock row gives an "ARTICLE : qty" row and a designation row, so 3
                    ' articles fill 6 grid rows; both rows of a pair carry the same ARTICLE, which
                    ' DG_MouseDown reads.
                    For iart As Integer = 0 To Drs.Length - 1
                        Dim Dr As DataRow = TBAJUST.NewRow
                        Dr("ARTICLE") = Drs(iart)("ARTICLE")
                        Dr("QTE") = Drs(iart)("QTE_UN_STOCK")
                        Dr("LIBELLE") = Dr("ARTICLE") + " : " + CInt(Drs(iart)("QTE_UN_STOCK")).ToString
                        TBAJUST.Rows.Add(Dr)
                        Dr = TBAJUST.NewRow
                        Dr("ARTICLE") = Drs(iart)("ARTICLE")
                        Dr("QTE") = Drs(iart)("QTE_UN_STOCK")
                        ' Select(...)(0) throws if the article is absent from ARTICLE; the outer
                        ' handler shows that error.
                        Dr("LIBELLE") = Ds.Tables("ARTICLE").Table.Select("ARTICLE='" + Drs(iart)("ARTICLE").ToString.Replace("'", "''") + "'")(0)("DESIGNATION").ToString.Replace("Vitrage ", "")
                        TBAJUST.Rows.Add(Dr)
                    Next
                    DG.Font = New Font("Arial", 10, FontStyle.Bold)
                    DG.DataSource = TBAJUST
                    Try
                        DG.Select(0)
                    Catch ex As Exception

                    End Try
                End If
            ElseIf ((Value.Length = 8 Or Value.Length = 4) And IsNumeric(Value)) Or (Value.Length = 7 And _LockVitr <> String.Empty And Not IsNumeric(Value) And Value.IndexOf("-") = -1 And Value <> "SHUTTLE") Then
                ' Under a lock the code is matched as an article at that location; otherwise it is
                ' matched as a container.
                If _LockVitr <> String.Empty Then
                    Ds.RefreshStock(_LockVitr, "LOC")
                    Drs = Ds.Tables("SPLocStockTb").Table.Select("LOC='" + _LockVitr + "' AND ARTICLE='" + Value.Replace("'", "''") + "' AND ISNEW=0")
                Else
                    Ds.RefreshStock(Value, "PALETTE")
                    Drs = Ds.Tables("SPLocStockTb").Table.Select("PALETTE='" + Value + "' AND ISNEW=0")
                End If
                Dim Qte As String = "0"
                ' No match shows a message and resets, which also drops any lock.
                If Drs.Count = 0 Then
                    General.Message("LE CONTENANT " + Value + " N'EXISTE PAS !", True, Nothing, True)
                    InitSaisie()
                    Exit Sub
                Else
                    Dim Drev As DataRow
                    ' Stock is truncated to Integer here and used for the comparisons below.
                    Dim QteStock As Integer = CInt(Drs(0)("QTE_UN_STOCK"))
                    Dim OK As Boolean
                    ' "No" leads to manual entry. "Yes" asks again, and "No" to that second
                    ' question also jumps to manual entry.
                    If General.Message("CONSOMMER TOUTE LA QUANTITE " + QteStock.ToString + " ?", False, Nothing, False) = DialogResult.No Then
SAISIE_ENTIERE:
                        ' The prompt repeats on empty or non-numeric input; only "Cancel" leaves
                        ' without a quantity.
                        Qte = General.InputBox("QUANTITE ?", Nothing, Nothing, 0)
                        Qte = General.ConvertLocal(Qte)
                        If Qte = "Cancel" Then
                            General.Message("SAISIE ANNULEE!", True, Nothing, True)
                            InitSaisie()
                            Exit Sub
                        ElseIf Qte = "" Then
                            GoTo SAISIE_ENTIERE
                        ElseIf Not IsNumeric(Qte) Then
                            GoTo SAISIE_ENTIERE
                        End If
                    Else
                        Qte = CDbl(Drs(0)("QTE_UN_STOCK"))
                        If General.Message("CONFIRMEZ VOUS CONSOMMER TOUTE LA QUANTITE " + Qte + " ?", False, Nothing, False) = DialogResult.No Then GoTo SAISIE_ENTIERE
                        OK = True
                    End If
                    ' Comparing with Nothing means comparing with 0, so an entry of "0" cancels.
                    If CDbl(Qte) = Nothing Then
                        General.Message("QUANTITE 0 SAISIE ANNULEE!", True, Nothing, True)
                        InitSaisie()
                        Exit Sub
                    ElseIf CInt(Qte) > QteStock Then
                        If General.Message("LA QUANTITE EST SUPERIEURE A CELLE EN STOCK !" + vbCrLf + "CONTINUER ?", False, Nothing, True) = DialogResult.No Then
                            InitSaisie()
                            Exit Sub
                        Else
                            OK = True
                        End If
                    ElseIf CDbl(Qte) = QteStock Then
                        OK = True
                    End If
                    ' For a partial quantity, the container is marked finished only after two
                    ' "Yes" answers about it being empty.
                    If Not OK Then
                        If General.Message("LE CONTENANT EST-IL VIDE ?", False, Nothing, False) = DialogResult.Yes Then
                            If General.Message("CONFIRMEZ VOUS QUE LE CONTENANT EST-IL VIDE ?", False, Nothing, False) = DialogResult.Yes Then
                                OK = True
                            End If
                        End If
                    End If
                    ' The movement row has ISNEW True and a negative quantity (5 consumed gives
                    ' -5). PALETTE is "VITRAGE" under a lock, and TERM records whether the
                    ' container is finished.
                    Drev = Ds.Tables("SPLocStockTb").Table.NewRow
                    Drev("PALETTE") = IIf(_LockVitr <> String.Empty, "VITRAGE", Value)

                    Drev("ISNEW") = True
                    Drev("LOC") = IsNull(Drs(0)("LOC"), "")
                    Drev("QTE_UN_STOCK") = -CDbl(Qte)
                    Drev("ARTICLE") = Drs(0)("ARTICLE")
                    Drev("TERM") = OK
                    Drev("FUSION") = True
                    Ds.Tables("SPLocStockTb").Table.Rows.Add(Drev)
                    Ds.SaveDataRow(Drev, False)
                    ' A finished row is zeroed and then deleted; otherwise the quantity is
                    ' subtracted, for example 12 - 5 leaves 7.
                    If OK Then
                        Drs(0)("QTE_UN_STOCK") = 0
                        Drs(0).Delete()
                    Else
                        Drs(0)("QTE_UN_STOCK") = Drs(0)("QTE_UN_STOCK") - Qte
                    End If
                    ' The source row is saved after the movement row has been saved.
                    Ds.SaveDataRow(Drs(0), True)
                    InitSaisie()
                End If
            Else
                General.Message("CODE NON RECONNU !", True, Nothing, True)
            End If
        Catch ex As Exception
            ' The message and stack trace are cut to 499 characters before display.
            Dim StrErr As String = ex.Message + vbCrLf + IsNull(ex.StackTrace, "").ToString
            If StrErr.Length > 499 Then StrErr = StrErr.Substring(0, 499)
            General.Message(StrErr, True, Nothing, True)
        End Try
      
    End Sub
    ''' <summary>
    ''' Restores the idle screen: empty CHANGELOC grid in a larger font, the container prompt, and
    ''' no lock or pending rows. It runs after every completed or cancelled consumption and on exit.
    ''' </summary>
    Private Sub InitSaisie()
        Try
            Drs = Nothing
            TBCHANGELOC.Clear()
            DG.Font = New Font("Arial", 14, FontStyle.Bold)
            DG.DataSource = TBCHANGELOC
            LblStat.Text = "CODE CONTENANT OU V..."
            _LockVitr = String.Empty
        Catch ex As Exception
            Dim StrErr As String = ex.Message + vbCrLf + IsNull(ex.StackTrace, "").ToString
            If StrErr.Length > 499 Then StrErr = StrErr.Substring(0, 499)
            General.Message(StrErr, True, Nothing, True)
        End Try
      
    End Sub
    ''' <summary>
    ''' Swaps "." and "," to match the current culture's decimal separator, so "2.5" becomes "2,5"
    ''' under a comma culture. "Cancel" returns -1, empty input returns Def, and a failed conversion
    ''' shows the error and returns Def.
    ''' </summary>
    Private Function ConvertDecimal(ByVal Value As String, ByVal Def As Decimal) As Decimal
        Dim DecValue As Decimal = Def
        If Not Value = Nothing Then
            Try
                If Value = "Cancel" Then Return -1
                If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                    DecValue = Value.Replace(".", ",").Trim
                Else
                    DecValue = Value.Replace(",", ".")
                End If
            Catch ex As Exception
                General.Message(ex.Message, True, Nothing, True)
            End Try
        End If
        Return DecValue
    End Function
    ''' <summary>
    ''' The screen is reset before ButtonClicked is raised.
    ''' </summary>
    Private Sub Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSortie.Click

        If sender Is Me.BtnSortie Then
            InitSaisie()
            RaiseEvent ButtonClicked(sender, e)
        End If

    End Sub
    ''' <summary>
    ''' Escape exits, Right opens manual barcode entry, and Up and Down move the selected grid row
    ''' within bounds.
    ''' </summary>
    Private Sub Palette_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Select Case e.KeyCode
            Case Keys.Escape
                Btn_Click(BtnSortie, New System.EventArgs)
            Case Keys.Right
                Scan(General.InputBox("CODE BARRE ?", Nothing, Nothing, 0))
            Case Keys.Up
                If DG.CurrentRowIndex > 0 Then
                    Dim Index As Integer = DG.CurrentRowIndex
                    DG.UnSelect(Index)
                    DG.CurrentRowIndex = Index - 1
                    DG.Select(DG.CurrentRowIndex)
                End If
            Case Keys.Down
                ' Both grid sources are DataTables, so this cast holds in either mode.
                If DG.CurrentRowIndex < CType(DG.DataSource, DataTable).Rows.Count - 1 Then
                    Dim Index As Integer = DG.CurrentRowIndex
                    DG.UnSelect(Index)
                    DG.CurrentRowIndex = Index + 1
                    DG.Select(DG.CurrentRowIndex)
                End If
            Case Keys.Delete

        End Select
    End Sub
    ''' <summary>
    ''' TBAJUST is built here but bound to the grid only after a location scan.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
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
    ''' Works only while a location is locked. After the operator confirms the article and its
    ''' designation, the article code goes to Scan, which accepts it only in the formats checked
    ''' there.
    ''' </summary>
    Private Sub DG_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DG.MouseDown
        If _LockVitr <> Nothing Then
            Dim hti As DataGrid.HitTestInfo = Me.DG.HitTest(e.X, e.Y)
            ' The hit row indexes TBAJUST directly, so taps outside its rows are ignored.
            If hti.Row >= 0 And hti.Row < TBAJUST.Rows.Count Then
                Dim Article As String = TBAJUST.Rows(hti.Row)("ARTICLE")
                Dim Designation As String = Ds.Tables("ARTICLE").Table.Select("ARTICLE='" + Article.Replace("'", "''") + "'")(0)("DESIGNATION")
                If General.Message(Article + vbCrLf + Designation, False, Nothing, True) = DialogResult.Yes Then
                    Scan(Article)
                End If
            End If
        End If
    End Sub
End Class
