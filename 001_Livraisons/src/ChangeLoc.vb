' Records where scanned containers and cartons are placed. A 4- or 8-digit container code or a
' 10-digit carton code is first added to the top of TBCHANGELOC with an empty LOC, and Drs is left
' set to show that a scan is waiting. A later location scan then gives that location to every row
' still lacking one. Stock rows in SPLocStockTb are updated or created for containers, and an
' UPDATE statement is queued in SPQUERY for cartons. A location scanned before any container is
' refused, and the key handler turns keyboard input into scans, row moves, exit and delete.
Imports System.Data.SqlClient
Public Class ChangeLoc : Implements IScanable

    Private ValScan As Mess
    Private SqlCd As SqlCommand
    Public TBCHANGELOC As DataTable
    Public Event ButtonClicked(ByVal sender As Object, ByVal e As System.EventArgs) Implements IScanable.ButtonClicked
    ''' <summary>
    ''' Load clears this value. During trimming, rows whose LOC equals it are kept, and a value
    ''' starting with "L" also starts the trim.
    ''' </summary>
    Private _LockEnc As String
    ''' <summary>
    ''' Holds the rows from the last code lookup. It is not Nothing while a scan awaits a location,
    ''' and it is reset after assignment, on exit and on a failed lookup.
    ''' </summary>
    Private Drs() As DataRow
    Public Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain
        Palette_KeyDown(sender, e)
    End Sub

    ''' <summary>
    ''' The parameters are not read; only the prompt and _LockEnc are reset.
    ''' </summary>
    Public Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load
        LblStat.Text = "CODE CONTENANT"
        _LockEnc = String.Empty
    End Sub

    Public Sub Scan(ByVal Value As String) Implements IScanable.Scan
        Try
            If Value = Nothing Then Exit Sub
            If Value = "Cancel" Then Exit Sub
            Value = Value.ToUpper

            ' A numeric code of 4 or 8 characters, such as "12345678", is handled as a container.
            If (Value.Length = 8 Or Value.Length = 4) And IsNumeric(Value) Then
                ' Allows a single refresh and retry through the GoTo, so an unknown code cannot
                ' loop forever.
                Dim RefreshTried As Boolean
LRefresh:       Drs = General.Ds.Tables("SPLocStockTb").Table.Select("PALETTE='" & Value & "' AND ISNEW=0")
                If Drs.Length > 0 Then
                    ' Inserting at index 0 puts the newest scan on top, which is the row
                    ' BtnDel_Click removes.
                    Dim dr As DataRow = TBCHANGELOC.NewRow
                    dr("ARTICLE") = Drs(0)("ARTICLE")
                    dr("QTE") = Drs(0)("QTE_UN_STOCK")
                    dr("PALETTE") = Value
                    dr("LOC") = ""
                    TBCHANGELOC.Rows.InsertAt(dr, 0)
                    DG.Select(0)
                ElseIf General.Ds.RefreshStock(Value, "PALETTE") And RefreshTried = False Then
                    RefreshTried = True
                    GoTo LRefresh
                Else
                    General.Message("LE CONTENANT N'EST PAS RECONNU ! VEUILLEZ ACTUALISER !", True, Nothing, True)
                    Drs = Nothing
                    Exit Sub
                End If
                LblStat.Text = "CODE LOCALISATION/CONTENANT"
            ElseIf Value.Length = 10 And IsNumeric(Value) Then
                Drs = General.Ds.Tables("PALETTESLIVR").Table.Select("CB=" & Value)
                If Drs.Count = 0 Then
                    General.Message("LE CODE CARTON N'EST PAS RECONNU OU DEJA ATTRIBUE !", True, Nothing, True)
                    Drs = Nothing
                Else
                    Dim dr As DataRow = TBCHANGELOC.NewRow
                    dr("ARTICLE") = ""
                    dr("QTE") = 1
                    dr("PALETTE") = Value
                    dr("LOC") = ""
                    TBCHANGELOC.Rows.InsertAt(dr, 0)
                    DG.Select(0)
                    LblStat.Text = "CODE LOCALISATION/CONTENANT"
                End If
            ElseIf ((Value.Length >= 7 And Value.Length <= 9) Or (Value.Length = 5 And Not Value.StartsWith("V"))) And Not IsNumeric(Value) Then
                ' A 7-character code is accepted only if it is "SHUTTLE" or contains a hyphen.
                If Value.Length = 7 And Not Value = "SHUTTLE" And Value.IndexOf("-") = -1 Then
                    General.Message("CE N'EST PAS UN CODE LOCALISATION !", True, Nothing, True)
                    Exit Sub
                End If
                If Drs Is Nothing Then
                    General.Message("SCANNEZ LE PRODUIT AVANT LA LOCALISATION !", True, Nothing, True)
                    Exit Sub
                Else
                    ' Every row without a location is collected, including earlier scans, not only
                    ' the one referenced by Drs.
                    Dim drPals() As DataRow = TBCHANGELOC.Select("LOC=''")
                    Dim Msg As String = Nothing
                    ' A pipe-delimited set of articles already checked, such as "|A1|A2|", so each
                    ' article is checked only once.
                    Dim ArticlesOk As String = "|"
                    For i As Integer = 0 To drPals.Count - 1

                        If Not drPals(i)("PALETTE").ToString.Length = 10 Then
                            If Not ArticlesOk.IndexOf("|" & drPals(i)("ARTICLE").ToString & "|") <> -1 Then
                                ' Finds stock already at this location holding a different
                                ' article. Quotes in the article are doubled so the filter stays
                                ' valid.
                                Dim Occupants As DataRow() = General.Ds.Tables("SPLocStockTb").Table.Select("LOC='" & Value & "' AND ARTICLE<>'" & drPals(i)("ARTICLE").ToString.Replace("'", "''") & "' AND ISNEW=0")
                                If Occupants.Count > 0 Then
                                    If Msg = Nothing Then
                                        Msg = "L'EMPLACEMENT A DEJA DES CONTENANTS !" & vbCrLf
                                    End If
                                    For ii As Integer = 0 To Occupants.Count - 1
                                        ' Occupants that are themselves waiting in this batch are
                                        ' not listed, because they are about to move here too.
                                        If TBCHANGELOC.Select("LOC='' AND PALETTE='" & Occupants(ii)("PALETTE") & "'").Count = 0 Then
                                            Msg += Occupants(ii)("PALETTE") & " " & Occupants(ii)("ARTICLE") & vbCrLf
                                        End If
                                    Next
                                End If
                                ArticlesOk += drPals(i)("ARTICLE").ToString & "|"
                            End If
                        End If
                    Next
                    If Not Msg = Nothing Then
                        ' The warning appears only if at least one occupant was listed after the
                        ' header. It does not stop the assignment below.
                        If Not Msg = "L'EMPLACEMENT A DEJA DES CONTENANTS !" & vbCrLf Then
                            General.Message(Msg, True, Nothing, True)
                        End If
                    End If
                    For i As Integer = 0 To drPals.Count - 1

                        ' Containers update the stock rows. Ten-character carton codes take the
                        ' SPQUERY path instead.
                        If Not drPals(i)("PALETTE").ToString.Length = 10 Then
                            Drs = General.Ds.Tables("SPLocStockTb").Table.Select("PALETTE='" & drPals(i)("PALETTE").ToString & "' AND ISNEW=0")
                            If Drs.Length > 0 Then
                                For ii As Integer = 0 To Drs.Length - 1
                                    Dim dr As DataRow = Drs(ii)
                                    ' The columns are made writable before assigning, since the
                                    ' table may have them marked read-only.
                                    dr.Table.Columns("LOC").ReadOnly = False
                                    dr.Table.Columns("ISMODIFIED").ReadOnly = False
                                    dr("LOC") = Value
                                    ' Rows selected with ISNEW=0 always meet this test, so they
                                    ' are flagged as modified.
                                    If General.IsNull(dr("ISNEW"), False) = False Then
                                        dr("ISMODIFIED") = True
                                    End If
                                    General.Ds.SaveDataRow(dr, False)
                                Next
                            Else
                                ' A container with no stock row gets a new row flagged both ISNEW
                                ' and ISMODIFIED, which is added to the table before it is saved.
                                Dim dr As DataRow = General.Ds.Tables("SPLocStockTb").Table.NewRow
                                dr.Table.Columns("LOC").ReadOnly = False
                                dr.Table.Columns("ISMODIFIED").ReadOnly = False
                                dr.Table.Columns("ISNEW").ReadOnly = False
                                dr("ARTICLE") = drPals(i)("ARTICLE").ToString
                                dr("PALETTE") = drPals(i)("PALETTE").ToString
                                dr("LOC") = Value
                                dr("ISMODIFIED") = True
                                dr("ISNEW") = True
                                General.Ds.Tables("SPLocStockTb").Table.Rows.Add(dr)
                                General.Ds.SaveDataRow(dr, False)
                            End If
                            drPals(i)("LOC") = Value
                        Else
                            drPals(i)("LOC") = Value
                            Dim drq As DataRow = General.Ds.Tables("SPQUERY").Table.NewRow
                            ' The location is quote-escaped, and the carton code is inserted
                            ' unquoted as a number.
                            drq("QUERY") = "UPDATE SPCOLISLIVR SET LOC='" & Value.Replace("'", "''") & "' WHERE CB=" & drPals(i)("PALETTE")
                            General.Ds.Tables("SPQUERY").Table.Rows.Add(drq)
                            General.Ds.SaveDataRow(drq, False)
                            ' Keeps the local PALETTESLIVR copy matching the queued update.
                            Dim drc() As DataRow = General.Ds.Tables("PALETTESLIVR").Table.Select("CB=" & drPals(i)("PALETTE"))
                            If drc.Count > 0 Then
                                drc(0)("LOC") = Value
                                General.Ds.SaveDataRow(drc(0), False)
                            End If
                        End If
                    Next
                    DG.Refresh()
                    ' Clearing Drs means the next location scan needs a new container scan first.
                    Drs = Nothing
                    LblStat.Text = "CODE CONTENANT"
                    ' Only indices 25 and above are trimmed, walking backward so removals do not
                    ' shift the indices still to be visited. For example, with 30 rows, indices 29
                    ' to 25 are checked, and rows without a location or with LOC equal to _LockEnc
                    ' are kept.
                    If TBCHANGELOC.Rows.Count > 25 Or General.IsNull(_LockEnc, String.Empty).ToString.StartsWith("L") Then
                        For x As Integer = TBCHANGELOC.Rows.Count - 1 To 25 Step -1
                            If Not General.IsNull(TBCHANGELOC.Rows(x)("LOC"), "") = "" And Not General.IsNull(TBCHANGELOC.Rows(x)("LOC"), "") = General.IsNull(_LockEnc, "") Then
                                TBCHANGELOC.Rows.Remove(TBCHANGELOC.Rows(x))
                            End If
                        Next
                    End If
                End If
            Else
                General.Message("CODE NON RECONNU !", True, Nothing, True)
            End If
        Catch ex As Exception
            ' Any failure is only shown as a message; the pending state stays as it was when the
            ' error occurred.
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Sub


    ''' <summary>
    ''' Returns Def for Nothing and -1 for "Cancel". It converts either separator to the current
    ''' culture's separator, so "1.5" under a "," culture becomes "1,5", which is 1.5. If parsing
    ''' fails, a message is shown and Def is returned.
    ''' </summary>
    Private Function ConvertDecimal(ByVal Value As String, ByVal Def As Decimal) As Decimal
        ConvertDecimal = Def
        If Value = Nothing Then Exit Function
        Try
            If Value = "Cancel" Then ConvertDecimal = -1 : Exit Function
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
    ''' Exiting drops any scan that is waiting, resets the prompt and raises ButtonClicked so the
    ''' host can react.
    ''' </summary>
    Private Sub Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
    BtnSortie.Click
        If sender Is BtnSortie Then
            Drs = Nothing
            LblStat.Text = "CODE CONTENANT"
            RaiseEvent ButtonClicked(sender, e)
        End If
    End Sub


    ''' <summary>
    ''' Escape exits, Right asks for a code and passes it to Scan, Up and Down move the selection
    ''' one row within the table's bounds, and Delete runs BtnDel_Click.
    ''' </summary>
    Private Sub Palette_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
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
                If DG.CurrentRowIndex < CType(DG.DataSource, DataTable).Rows.Count - 1 Then
                    Dim Indexsel As Integer = DG.CurrentRowIndex
                    DG.UnSelect(Indexsel)
                    DG.CurrentRowIndex = Indexsel + 1
                    DG.Select(DG.CurrentRowIndex)
                End If
            Case Keys.Delete
                BtnDel_Click(BtnDel, Nothing)
        End Select
    End Sub

    Private Sub DG_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    End Sub

    Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' The columns are defined in code, and QTE is Decimal so both stock quantities and the
        ' fixed 1 for cartons fit.
        TBCHANGELOC = New DataTable("CHANGELOC")
        TBCHANGELOC.Columns.Add(New DataColumn("ARTICLE", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("PALETTE", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("LOC", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("QTE", GetType(Decimal)))
        DG.DataSource = TBCHANGELOC

    End Sub

   
    Private Sub BtnDel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnDel.Click
        ' Removes the top row only while it still has no location, which undoes the latest scan
        ' that has not been assigned yet.
        If TBCHANGELOC.Rows.Count > 0 Then
            If General.IsNull(TBCHANGELOC.Rows(0)("LOC"), "") = "" Then
                TBCHANGELOC.Rows.RemoveAt(0)
            End If
        End If
    End Sub

End Class
