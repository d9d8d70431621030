<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Inventaire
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
        Me.GSCHANGELOC = New System.Windows.Forms.DataGridTableStyle
        Me.DataGridTextBoxColumn1 = New System.Windows.Forms.DataGridTextBoxColumn
        Me.DataGridTextBoxColumn2 = New System.Windows.Forms.DataGridTextBoxColumn
        Me.DataGridTextBoxColumn3 = New System.Windows.Forms.DataGridTextBoxColumn
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Label1 = New System.Windows.Forms.Label
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnSortie
        '
        Me.BtnSortie.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnSortie.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnSortie.Location = New System.Drawing.Point(0, 3)
        Me.BtnSortie.Name = "BtnSortie"
        Me.BtnSortie.Size = New System.Drawing.Size(241, 33)
        Me.BtnSortie.TabIndex = 3
        Me.BtnSortie.Text = "SORTIE (ESC)"
        '
        'LblStat
        '
        Me.LblStat.BackColor = System.Drawing.Color.ForestGreen
        Me.LblStat.Dock = System.Windows.Forms.DockStyle.Top
        Me.LblStat.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.LblStat.ForeColor = System.Drawing.Color.BlanchedAlmond
        Me.LblStat.Location = New System.Drawing.Point(0, 26)
        Me.LblStat.Name = "LblStat"
        Me.LblStat.Size = New System.Drawing.Size(241, 25)
        '
        'DG
        '
        Me.DG.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.DG.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DG.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.DG.Location = New System.Drawing.Point(0, 51)
        Me.DG.Name = "DG"
        Me.DG.RowHeadersVisible = False
        Me.DG.Size = New System.Drawing.Size(241, 179)
        Me.DG.TabIndex = 6
        Me.DG.TableStyles.Add(Me.GSCHANGELOC)
        '
        'GSCHANGELOC
        '
        Me.GSCHANGELOC.GridColumnStyles.Add(Me.DataGridTextBoxColumn1)
        Me.GSCHANGELOC.GridColumnStyles.Add(Me.DataGridTextBoxColumn2)
        Me.GSCHANGELOC.GridColumnStyles.Add(Me.DataGridTextBoxColumn3)
        Me.GSCHANGELOC.MappingName = "CHANGELOC"
        '
        'DataGridTextBoxColumn1
        '
        Me.DataGridTextBoxColumn1.Format = ""
        Me.DataGridTextBoxColumn1.FormatInfo = Nothing
        Me.DataGridTextBoxColumn1.HeaderText = "CONTEN."
        Me.DataGridTextBoxColumn1.MappingName = "PALETTE"
        Me.DataGridTextBoxColumn1.Width = 100
        '
        'DataGridTextBoxColumn2
        '
        Me.DataGridTextBoxColumn2.Format = ""
        Me.DataGridTextBoxColumn2.FormatInfo = Nothing
        Me.DataGridTextBoxColumn2.HeaderText = "LOC"
        Me.DataGridTextBoxColumn2.MappingName = "LOC"
        Me.DataGridTextBoxColumn2.Width = 75
        '
        'DataGridTextBoxColumn3
        '
        Me.DataGridTextBoxColumn3.Format = ""
        Me.DataGridTextBoxColumn3.FormatInfo = Nothing
        Me.DataGridTextBoxColumn3.HeaderText = "QTE"
        Me.DataGridTextBoxColumn3.MappingName = "QTE"
        Me.DataGridTextBoxColumn3.Width = 50
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.ForestGreen
        Me.Panel1.Controls.Add(Me.BtnSortie)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 230)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(241, 39)
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.ForestGreen
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.ForeColor = System.Drawing.Color.BlanchedAlmond
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(241, 26)
        Me.Label1.Text = "Inventaire"
        '
        'Inventaire
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.DarkRed
        Me.Controls.Add(Me.DG)
        Me.Controls.Add(Me.LblStat)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "Inventaire"
        Me.Size = New System.Drawing.Size(241, 269)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnSortie As System.Windows.Forms.Button
    Friend WithEvents LblStat As System.Windows.Forms.Label
    Friend WithEvents DG As System.Windows.Forms.DataGrid
    Friend WithEvents GSCHANGELOC As System.Windows.Forms.DataGridTableStyle
    Friend WithEvents DataGridTextBoxColumn1 As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents DataGridTextBoxColumn2 As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents DataGridTextBoxColumn3 As System.Windows.Forms.DataGridTextBoxColumn
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
