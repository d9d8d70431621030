' Records returned goods on a user control that is driven by scanned codes. A five-character code
' starting with V locks a location. An eight-digit code, or a seven-character code while a
' location is locked, is looked up among existing stock rows in SPLocStockTb. The user is then
' asked for a quantity. Any matched row has its stock raised and is saved, and a new row flagged
' ISNEW and ISRETOUR is added and saved. Each return is also pushed onto a history table of at
' most 25 rows. InitSaisie resets the state after every entry.
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports System.Data


Public Class Retour
    Inherits System.Windows.Forms.UserControl
    Implements IScanable

    Private ValScan As Mess
    Private SqlCd As SqlClient.SqlCommand
    ''' <summary>
    ''' History of recorded returns, newest first, bound as DG's data source in New.
    ''' </summary>
    Private TBCHANGELOC As DataTable

    Event ButtonClicked(ByVal Sender As Object, ByVal e As System.EventArgs) Implements IScanable.ButtonClicked

    ''' <summary>
    ''' Location code from a V scan; String.Empty means no location is locked.
    ''' </summary>
    Private _LockVitr As String
    ''' <summary>
    ''' Rows matched by the last lookup; only the first one is updated.
    ''' </summary>
    Private Drs() As DataRow

    Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain
        Palette_KeyDown(sender, e)
    End Sub

    Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load
        ' The list of returns starts anew on each visit and is kept from one entry to the next.
        TBCHANGELOC.Clear()
        InitSaisie()
    End Sub

    Sub Scan(ByVal Value As String) Implements IScanable.Scan
        Try
            Dim Article As String
            Dim Loc As String
            Dim QTE As String

            ' In VB an empty string also equals Nothing, so empty input returns without touching
            ' the locked location.
            If Value = Nothing Then Exit Sub
            If Value = "Cancel" Then Exit Sub
            ' Upper-casing lets "v1234" lock a location just like "V1234".
            Value = Value.ToUpper
            If Value.Length = 5 And Value.StartsWith("V") Then
                _LockVitr = Value
                LblStat.Text = "CODE ARTICLE ?"
            ElseIf Value.Length = 8 And IsNumeric(Value) Or Value.Length = 7 And _LockVitr <> String.Empty And Not IsNumeric(Value) And Value.IndexOf("-") = -1 And Value <> "SHUTTLE" Then
                QTE = "0"
                If _LockVitr <> String.Empty Then
                    Ds.RefreshStock(_LockVitr, "LOC")
                    ' Quotes are doubled so the codes stay literal inside the DataTable filter.
                    ' ISNEW=0 leaves out rows that earlier returns added.
                    Drs = Ds.Tables("SPLocStockTb").Table.Select("LOC='" & _LockVitr.Replace("'", "''") & "' AND ARTICLE='" & Value.Replace("'", "''") & "' AND ISNEW=0")
                Else
                    Ds.RefreshStock(Value, "PALETTE")
                    Drs = Ds.Tables("SPLocStockTb").Table.Select("PALETTE='" & Value & "' AND ISNEW=0")
                End If
                ' With a locked location, an unknown code is still accepted and taken as the
                ' article at that location.
                If Drs.Count = 0 Then
                    If _LockVitr = String.Empty Then
                        Message("CONTENANT NON RECONNU !", True, Nothing, True)
                        InitSaisie()
                        Exit Sub
                    Else
                        Article = Value
                        Loc = _LockVitr
                    End If
                Else
                    Article = Drs(0)("ARTICLE")
                    Loc = IsNull(Drs(0)("LOC"), "")
                End If
' Asks again until the quantity is numeric; only Cancel abandons the entry and resets.
Reccom:
                QTE = InputBox("QUANTITE ?", Nothing, Nothing, 0)
                QTE = ConvertLocal(QTE)
                If QTE = "Cancel" Then
                    Message("SAISIE ANNULEE!", True, Nothing, True)
                    InitSaisie()
                    Exit Sub
                ElseIf QTE = "" Then
                    GoTo Reccom
                ElseIf Not IsNumeric(QTE) Then
                    GoTo Reccom
                End If
                Dim Dr As DataRow = Ds.Tables("SPLocStockTb").Table.NewRow
                ' Returns made under a locked location are stored under the literal pallet
                ' "VITRAGE".
                Dr("PALETTE") = IIf(_LockVitr <> String.Empty, "VITRAGE", Value)
                Dr("ISNEW") = True
                Dr("ISRETOUR") = True
                Dr("ARTICLE") = Article
                Dr("LOC") = Loc
                If Drs.Count > 0 Then
                    ' Adds the returned quantity to the first matched stock row, e.g. 10 + 3 gives
                    ' 13, and saves that row.
                    Drs(0)("QTE_UN_STOCK") += QTE
                    Ds.SaveDataRow(Drs(0), True)
                End If
                Dr("QTE_UN_STOCK") = QTE
                Dr("TERM") = False


                Dim DRHIS As DataRow
                DRHIS = TBCHANGELOC.NewRow
                ' Because the QTE column is typed Decimal, the text quantity is converted when
                ' stored.
                DRHIS("QTE") = Dr("QTE_UN_STOCK")
                DRHIS("PALETTE") = IIf(_LockVitr <> String.Empty, "VITRAGE", Value)
                DRHIS("LOC") = Dr("LOC")
                ' Inserting at index 0 keeps the newest return at the top of the grid.
                TBCHANGELOC.Rows.InsertAt(DRHIS, 0)

                Ds.Tables("SPLocStockTb").Table.Rows.Add(Dr)
                Ds.SaveDataRow(Dr, False)
                ' Oldest rows are cut from the end. With 26 rows the loop runs once, for index 25,
                ' leaving 25.
                If TBCHANGELOC.Rows.Count > 25 Then
                    Dim ir As Integer
                    For ir = TBCHANGELOC.Rows.Count - 1 To 25 Step -1
                        TBCHANGELOC.Rows.Remove(TBCHANGELOC.Rows(ir))
                    Next
                End If
                InitSaisie()
            Else
                Message("CODE NON RECONNU !", True, Nothing, True)
            End If
        Catch ex As Exception
            ' On an exception the locked location and Drs are kept, because InitSaisie is not
            ' called.
            Message(ex.Message, True, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after each completed, rejected or cancelled entry, on Load and on exit.
    ''' </summary>
    Private Sub InitSaisie()
        Drs = Nothing
        LblStat.Text = "CODE CONTENANT OU V... "
        _LockVitr = String.Empty
    End Sub

    ''' <summary>
    ''' Converts the text using the current culture's decimal separator. For example, "1.5" becomes
    ''' "1,5" under a comma culture, giving 1.5. "Cancel" gives -1, and Nothing or a failed
    ''' conversion gives Def.
    ''' </summary>
    Private Function ConvertDecimal(ByVal Value As String, ByVal Def As Decimal) As Decimal
        Dim RetDec As Decimal = Def
        If Value <> Nothing Then
            Try
                If Value = "Cancel" Then Return -1
                If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                    RetDec = CDec(Value.Replace(".", ",").Trim)
                Else
                    RetDec = CDec(Value.Replace(",", "."))
                End If
            Catch ex As Exception
                Message(ex.Message, True, Nothing, True)
            End Try
        End If
        Return RetDec
    End Function

    ''' <summary>
    ''' Resets the entry before raising ButtonClicked, so leaving never keeps a half-entered return.
    ''' </summary>
    Private Sub Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSortie.Click
        If sender Is BtnSortie Then
            InitSaisie()
            RaiseEvent ButtonClicked(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Escape acts like the exit button. Right asks for a code and passes it to Scan. Up and Down
    ''' move the current row by one, staying between zero and the last row of the bound table.
    ''' </summary>
    Private Sub Palette_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim idx As Integer
        Select Case e.KeyCode
            Case Keys.Escape
                Btn_Click(BtnSortie, New System.EventArgs)
            Case Keys.Delete
            Case Keys.Right
                Scan(InputBox("CODE BARRE ?", Nothing, Nothing, 0))
            Case Keys.Up
                If DG.CurrentRowIndex > 0 Then
                    idx = DG.CurrentRowIndex
                    DG.UnSelect(idx)
                    DG.CurrentRowIndex = (idx - 1)
                    DG.Select(DG.CurrentRowIndex)
                End If
            Case Keys.Down
                ' The cast holds because New binds TBCHANGELOC as the data source.
                If DG.CurrentRowIndex < CType(DG.DataSource, DataTable).Rows.Count - 1 Then
                    idx = DG.CurrentRowIndex
                    DG.UnSelect(idx)
                    DG.CurrentRowIndex = (idx + 1)
                    DG.Select(DG.CurrentRowIndex)
                End If
        End Select
    End Sub

    Private Sub DG_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    End Sub


    ''' <summary>
    ''' The history table is built after InitializeComponent, because DG must already exist when it
    ''' is bound.
    ''' </summary>
    Public Sub New()
        ' Cet appel est requis par le Concepteur Windows Forms.
        InitializeComponent()
        TBCHANGELOC = New DataTable("CHANGELOC")
        TBCHANGELOC.Columns.Add(New DataColumn("PALETTE", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("LOC", GetType(String)))
        TBCHANGELOC.Columns.Add(New DataColumn("QTE", GetType(Decimal)))
        DG.DataSource = TBCHANGELOC
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub


End Class
