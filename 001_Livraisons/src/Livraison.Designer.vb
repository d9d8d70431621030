<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Livraison
    Inherits System.Windows.Forms.UserControl

    'UserControl remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BtnSortie = New System.Windows.Forms.Button
        Me.LblStat = New System.Windows.Forms.Label
        Me.DG = New System.Windows.Forms.DataGrid
        Me.SCANET = New System.Windows.Forms.DataGridTableStyle
        Me.PIECE = New System.Windows.Forms.DataGridTextBoxColumn
        Me.CLIENT = New System.Windows.Forms.DataGridTextBoxColumn
        Me.SCANLG = New System.Windows.Forms.DataGridTableStyle
        Me.ART = New System.Windows.Forms.DataGridTextBoxColumn
        Me.QTE_UN_STOCK = New System.Windows.Forms.DataGridTextBoxColumn
        Me.FAIT = New System.Windows.Forms.DataGridTextBoxColumn
        Me.RESTE = New System.Windows.Forms.DataGridTextBoxColumn
        Me.GSMVT = New System.Windows.Forms.DataGridTableStyle
        Me.PALETTE = New System.Windows.Forms.DataGridTextBoxColumn
        Me.LOCAL = New System.Windows.Forms.DataGridTextBoxColumn
        Me.SCANCONT = New System.Windows.Forms.DataGridTableStyle
        Me.CONTAINER = New System.Windows.Forms.DataGridTextBoxColumn
        Me.GCLG_PALETTE = New System.Windows.Forms.DataGridTableStyle
        Me.DataGridTextBoxColumn1 = New System.Windows.Forms.DataGridTextBoxColumn
        Me.DataGridTextBoxColumn2 = New System.Windows.Forms.DataGridTextBoxColumn
        Me.DataGridTextBoxColumn3 = New System.Windows.Forms.DataGridTextBoxColumn
        Me.BtnFin = New System.Windows.Forms.Button
        Me.BtnNv = New System.Windows.Forms.Button
        Me.BtnSuppr = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnSortie
        '
        Me.BtnSortie.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnSortie.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnSortie.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnSortie.Location = New System.Drawing.Point(3, 81)
        Me.BtnSortie.Name = "BtnSortie"
        Me.BtnSortie.Size = New System.Drawing.Size(235, 33)
        Me.BtnSortie.TabIndex = 3
        Me.BtnSortie.Text = "SORTIE (ESC)"
        '
        'LblStat
        '
        Me.LblStat.Dock = System.Windows.Forms.DockStyle.Top
        Me.LblStat.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.LblStat.ForeColor = System.Drawing.Color.BlanchedAlmond
        Me.LblStat.Location = New System.Drawing.Point(0, 0)
        Me.LblStat.Name = "LblStat"
        Me.LblStat.Size = New System.Drawing.Size(241, 42)
        '
        'DG
        '
        Me.DG.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.DG.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DG.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.DG.Location = New System.Drawing.Point(0, 42)
        Me.DG.Name = "DG"
        Me.DG.RowHeadersVisible = False
        Me.DG.Size = New System.Drawing.Size(241, 110)
        Me.DG.TabIndex = 4
        Me.DG.TableStyles.Add(Me.SCANET)
        Me.DG.TableStyles.Add(Me.SCANLG)
        Me.DG.TableStyles.Add(Me.GSMVT)
        Me.DG.TableStyles.Add(Me.SCANCONT)
        Me.DG.TableStyles.Add(Me.GCLG_PALETTE)
        '
        'SCANET
        '
        Me.SCANET.GridColumnStyles.Add(Me.PIECE)
        Me.SCANET.GridColumnStyles.Add(Me.CLIENT)
        Me.SCANET.MappingName = "SCANET"
        '
        'PIECE
        '
        Me.PIECE.Format = ""
        Me.PIECE.FormatInfo = Nothing
        Me.PIECE.HeaderText = "SERIE"
        Me.PIECE.MappingName = "PIECE"
        Me.PIECE.Width = 100
        '
        'CLIENT
        '
        Me.CLIENT.Format = ""
        Me.CLIENT.FormatInfo = Nothing
        Me.CLIENT.HeaderText = "CLIENT"
        Me.CLIENT.MappingName = "ID"
        Me.CLIENT.Width = 140
        '
        'SCANLG
        '
        Me.SCANLG.GridColumnStyles.Add(Me.ART)
        Me.SCANLG.GridColumnStyles.Add(Me.QTE_UN_STOCK)
        Me.SCANLG.GridColumnStyles.Add(Me.FAIT)
        Me.SCANLG.GridColumnStyles.Add(Me.RESTE)
        Me.SCANLG.MappingName = "SCANLG"
        '
        'ART
        '
        Me.ART.Format = ""
        Me.ART.FormatInfo = Nothing
        Me.ART.HeaderText = "ARTICLE"
        Me.ART.MappingName = "ART"
        Me.ART.NullText = ""
        Me.ART.Width = 80
        '
        'QTE_UN_STOCK
        '
        Me.QTE_UN_STOCK.Format = "0"
        Me.QTE_UN_STOCK.FormatInfo = Nothing
        Me.QTE_UN_STOCK.HeaderText = "QTE"
        Me.QTE_UN_STOCK.MappingName = "QTE_UN_STOCK"
        Me.QTE_UN_STOCK.NullText = ""
        Me.QTE_UN_STOCK.Width = 45
        '
        'FAIT
        '
        Me.FAIT.Format = "0"
        Me.FAIT.FormatInfo = Nothing
        Me.FAIT.HeaderText = "FAIT"
        Me.FAIT.MappingName = "FAIT"
        Me.FAIT.NullText = ""
        '
        'RESTE
        '
        Me.RESTE.Format = "0"
        Me.RESTE.FormatInfo = Nothing
        Me.RESTE.HeaderText = "RESTE"
        Me.RESTE.MappingName = "RESTE"
        Me.RESTE.NullText = ""
        Me.RESTE.Width = 45
        '
        'GSMVT
        '
        Me.GSMVT.GridColumnStyles.Add(Me.PALETTE)
        Me.GSMVT.GridColumnStyles.Add(Me.LOCAL)
        Me.GSMVT.MappingName = "GSMVTRECEP"
        '
        'PALETTE
        '
        Me.PALETTE.Format = ""
        Me.PALETTE.FormatInfo = Nothing
        Me.PALETTE.HeaderText = "PALETTE"
        Me.PALETTE.MappingName = "PALETTE"
        Me.PALETTE.NullText = ""
        Me.PALETTE.Width = 100
        '
        'LOCAL
        '
        Me.LOCAL.Format = ""
        Me.LOCAL.FormatInfo = Nothing
        Me.LOCAL.HeaderText = "LOCAL"
        Me.LOCAL.MappingName = "LOC"
        Me.LOCAL.NullText = ""
        Me.LOCAL.Width = 100
        '
        'SCANCONT
        '
        Me.SCANCONT.GridColumnStyles.Add(Me.CONTAINER)
        Me.SCANCONT.MappingName = "SCANCONT"
        '
        'CONTAINER
        '
        Me.CONTAINER.Format = ""
        Me.CONTAINER.FormatInfo = Nothing
        Me.CONTAINER.HeaderText = "CMR"
        Me.CONTAINER.MappingName = "CONTAINER"
        Me.CONTAINER.Width = 300
        '
        'GCLG_PALETTE
        '
        Me.GCLG_PALETTE.GridColumnStyles.Add(Me.DataGridTextBoxColumn1)
        Me.GCLG_PALETTE.GridColumnStyles.Add(Me.DataGridTextBoxColumn2)
        Me.GCLG_PALETTE.GridColumnStyles.Add(Me.DataGridTextBoxColumn3)
        Me.GCLG_PALETTE.MappingName = "GCLG_PALETTE"
        '
        'DataGridTextBoxColumn1
        '
        Me.DataGridTextBoxColumn1.Format = ""
        Me.DataGridTextBoxColumn1.FormatInfo = Nothing
        Me.DataGridTextBoxColumn1.HeaderText = "PAQUET"
        Me.DataGridTextBoxColumn1.MappingName = "PALETTE"
        Me.DataGridTextBoxColumn1.Width = 120
        '
        'DataGridTextBoxColumn2
        '
        Me.DataGridTextBoxColumn2.Format = ""
        Me.DataGridTextBoxColumn2.FormatInfo = Nothing
        Me.DataGridTextBoxColumn2.HeaderText = "QTE"
        Me.DataGridTextBoxColumn2.MappingName = "QTE_UN_STOCK"
        Me.DataGridTextBoxColumn2.Width = 60
        '
        'DataGridTextBoxColumn3
        '
        Me.DataGridTextBoxColumn3.Format = ""
        Me.DataGridTextBoxColumn3.FormatInfo = Nothing
        Me.DataGridTextBoxColumn3.MappingName = "QUAL"
        '
        'BtnFin
        '
        Me.BtnFin.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnFin.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnFin.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnFin.Location = New System.Drawing.Point(3, 3)
        Me.BtnFin.Name = "BtnFin"
        Me.BtnFin.Size = New System.Drawing.Size(235, 33)
        Me.BtnFin.TabIndex = 6
        Me.BtnFin.Text = "FIN CAMION (F2)"
        Me.BtnFin.Visible = False
        '
        'BtnNv
        '
        Me.BtnNv.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnNv.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnNv.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnNv.Location = New System.Drawing.Point(3, 42)
        Me.BtnNv.Name = "BtnNv"
        Me.BtnNv.Size = New System.Drawing.Size(235, 33)
        Me.BtnNv.TabIndex = 8
        Me.BtnNv.Text = "NV CAMION (F1)"
        Me.BtnNv.Visible = False
        '
        'BtnSuppr
        '
        Me.BtnSuppr.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnSuppr.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnSuppr.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnSuppr.Location = New System.Drawing.Point(3, 42)
        Me.BtnSuppr.Name = "BtnSuppr"
        Me.BtnSuppr.Size = New System.Drawing.Size(235, 33)
        Me.BtnSuppr.TabIndex = 10
        Me.BtnSuppr.Text = "SUPPR UNE PAL (DEL)"
        Me.BtnSuppr.Visible = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.DarkRed
        Me.Panel1.Controls.Add(Me.BtnSortie)
        Me.Panel1.Controls.Add(Me.BtnFin)
        Me.Panel1.Controls.Add(Me.BtnNv)
        Me.Panel1.Controls.Add(Me.BtnSuppr)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 152)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(241, 117)
        '
        'Livraison
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.DarkRed
        Me.Controls.Add(Me.DG)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.LblStat)
        Me.Name = "Livraison"
        Me.Size = New System.Drawing.Size(241, 269)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnSortie As System.Windows.Forms.Button
    Friend WithEvents LblStat As System.Windows.Forms.Label
    Friend WithEvents DG As System.Windows.Forms.DataGrid
    Friend WithEvents SCANET As System.Windows.Forms.DataGridTableStyle
    Friend WithEvents PIECE As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents BtnFin As System.Windows.Forms.Button
    Friend WithEvents SCANLG As System.Windows.Forms.DataGridTableStyle
    Friend WithEvents ART As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents QTE_UN_STOCK As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents RESTE As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents FAIT As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents GSMVT As System.Windows.Forms.DataGridTableStyle
    Friend WithEvents PALETTE As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents LOCAL As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents CLIENT As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents BtnNv As System.Windows.Forms.Button
    Friend WithEvents SCANCONT As System.Windows.Forms.DataGridTableStyle
    Friend WithEvents CONTAINER As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents BtnSuppr As System.Windows.Forms.Button
    Friend WithEvents GCLG_PALETTE As System.Windows.Forms.DataGridTableStyle
    Friend WithEvents DataGridTextBoxColumn1 As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents DataGridTextBoxColumn2 As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents DataGridTextBoxColumn3 As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents Panel1 As System.Windows.Forms.Panel

End Class
