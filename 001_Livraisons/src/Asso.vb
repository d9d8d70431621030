' Scan screen that pairs an 8-digit container code with a 34-digit lot code. Each pair is recorded
' in an in-memory table shown in the grid, and a stored-procedure call is queued through
' General.Ds. Scans come from the host through Scan, or from the Right key's input box. A
' container scan adds a row at the top, and the next lot scan completes that row. LblStat tells
' the operator which code is expected next.
Option Explicit On

Imports System.Net.Sockets
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Globalization
Public Class Asso
    Implements IScanable

    Private ValScan As Mess
    Private SqlCd As SqlCommand
    Public TBCHANGELOC As DataTable
    Public Event ButtonClicked As IScanable.ButtonClickedEventHandler Implements IScanable.ButtonClicked
    ''' <summary>
    ''' Lot value protected from trimming in Scan. A value starting with "L" also forces the trim
    ''' check.
    ''' </summary>
    Private _LockEnc As String
    Public Sub KeyDownMain(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements IScanable.KeyDownMain

        Palette_KeyDown(sender, e)

    End Sub
    Public Sub Load(ByVal Param As String, ByVal Param1 As String, ByVal Param2 As String) Implements IScanable.Load
        LblStat.Text = "CODE CONTENANT"
        ' Resets the prompt and clears the lock, so trimming then depends only on row count.
        _LockEnc = String.Empty
    End Sub
    Public Sub Scan(ByVal Value As String) Implements IScanable.Scan

        Try

            If Value = Nothing Then Exit Sub
            If Value = "Cancel" Then Exit Sub
            Value = Value.ToUpper
            ' Anything other than an 8- or 34-character numeric value falls through to the "not
            ' recognised" message.
            If (Value.Length = 8) And IsNumeric(Value) Then

                'CONTENANT

                Dim r As DataRow = TBCHANGELOC.NewRow

                ' LOC stays empty until a lot is scanned, which also lets BtnDel_Click remove this
                ' row.
                r.Item("PALETTE") = Value
                r.Item("LOC") = ""

                TBCHANGELOC.Rows.InsertAt(r, 0)
                DG.Select(0)

                LblStat.Text = "CODE LOT"

            ElseIf (Value.Length = 34) And IsNumeric(Value) Then

                'LOT

                If TBCHANGELOC.Rows.Count > 0 Then

                    ' Always fills the newest row, so a second lot scanned in a row overwrites the
                    ' first and queues another call.
                    TBCHANGELOC.Rows(0).Item("LOC") = Value
                    DG.Refresh()

                    ' The EXEC text, built from the container and lot of the top row, is stored in
                    ' the QUERY column and handed to General.Ds.SaveDataRow.
                    Dim DR As DataRow = General.Ds.Tables("SPQUERY").Table.NewRow
                    DR.Item("QUERY") = "EXEC [SPCBPALETTESPrintETIQUMAG] '" + TBCHANGELOC.Rows(0).Item("PALETTE") + "','" + TBCHANGELOC.Rows(0).Item("LOC") + "'"
                    General.Ds.Tables("SPQUERY").Table.Rows.Add(DR)
                    General.Ds.SaveDataRow(DR, False)

                End If

                LblStat.Text = "CODE CONTENANT"

                If TBCHANGELOC.Rows.Count > 25 Or General.IsNull(_LockEnc, String.Empty).ToString.StartsWith("L") Then
                    ' Walks backward so removals don't shift rows not yet visited. With 27 rows,
                    ' only indexes 26 and 25 are checked; rows 0 to 24 are always kept.
                    For I As Integer = TBCHANGELOC.Rows.Count - 1 To 25 Step -1
                        ' Keeps rows still waiting for a lot and rows whose lot equals the lock.
                        If Not General.IsNull(TBCHANGELOC.Rows(I).Item("LOC"), "") = "" And Not General.IsNull(TBCHANGELOC.Rows(I).Item("LOC"), "") = General.IsNull(_LockEnc, "") Then
                            TBCHANGELOC.Rows.Remove(TBCHANGELOC.Rows(I))
                        End If
                    Next
                End If

            Else
                General.Message("CODE NON RECONNU !", True, Nothing, True)

            End If


        Catch ex As Exception
            General.Message(ex.Message, True, Nothing, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns Def for Nothing and -1 for "Cancel". Otherwise it swaps the separator to the current
    ''' culture's and relies on implicit string-to-Decimal conversion, e.g. "3.5" becomes "3,5"
    ''' under a comma culture. If conversion fails, the message is shown and Def stays the result.
    ''' </summary>
    Private Function ConvertDecimal(ByVal Value As String, ByVal Def As Decimal) As Decimal

        ConvertDecimal = Def

        If Value = Nothing Then Return ConvertDecimal

        Try

            If Value = "Cancel" Then Return -1

            If CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then

                ConvertDecimal = Value.Replace(".", ",").Trim

            Else

                ConvertDecimal = Value.Replace(",", ".")

            End If

        Catch ex As Exception

            General.Message(ex.Message, True, Nothing, True)

        End Try

    End Function
    Private Sub Btn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSortie.Click

        ' Resets the prompt before handing the exit to the host through ButtonClicked.
        If sender Is BtnSortie Then
            LblStat.Text = "CODE CONTENANT"
            RaiseEvent ButtonClicked(sender, e)
        End If

    End Sub
    Private Sub Palette_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            ' Escape acts like the exit button; Right asks for a barcode and feeds it to Scan.
            Case Keys.Escape
                Btn_Click(BtnSortie, New System.EventArgs)
            Case Keys.Right
                Scan(General.InputBox("CODE BARRE ?", Nothing, Nothing, 0))

            Case Keys.Up

                ' Up and Down move the highlight one row within bounds, unselecting the old row
                ' first so only one stays selected.
                If DG.CurrentRowIndex > 0 Then
                    Dim I As Integer = DG.CurrentRowIndex
                    DG.UnSelect(I)
                    DG.CurrentRowIndex = I - 1
                    DG.Select(DG.CurrentRowIndex)
                End If

            Case Keys.Down

                If DG.CurrentRowIndex < CType(DG.DataSource, DataTable).Rows.Count - 1 Then
                    Dim I As Integer = DG.CurrentRowIndex
                    DG.UnSelect(I)
                    DG.CurrentRowIndex = I + 1
                    DG.Select(DG.CurrentRowIndex)
                End If

        End Select
    End Sub

    Private Sub DG_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    End Sub
    Public Sub New()

        ' Cet appel est requis par le Concepteur Windows Forms.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel de InitializeComponent()
        TBCHANGELOC = New DataTable("CHANGELOC")

        ' Scan fills only PALETTE and LOC; ARTICLE and QTE are not set here.
        TBCHANGELOC.Columns.Add(New DataColumn("ARTICLE", GetType(System.String)))
        TBCHANGELOC.Columns.Add(New DataColumn("PALETTE", GetType(System.String)))
        TBCHANGELOC.Columns.Add(New DataColumn("LOC", GetType(System.String)))
        TBCHANGELOC.Columns.Add(New DataColumn("QTE", GetType(System.Decimal)))

        DG.DataSource = TBCHANGELOC

    End Sub
    Private Sub BtnDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


        If TBCHANGELOC.Rows.Count > 0 Then
            ' Only the newest row, and only while it has no lot yet, can be deleted.
            If General.IsNull(TBCHANGELOC.Rows(0).Item("LOC"), "") = "" Then
                TBCHANGELOC.Rows.RemoveAt(0)
            End If
        End If


    End Sub
End Class
