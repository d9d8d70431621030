<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainControl
    Inherits System.Windows.Forms.UserControl

    'UserControl reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainControl))
        Me.BtnPal = New System.Windows.Forms.Button
        Me.BtnConsom = New System.Windows.Forms.Button
        Me.BtnSortie = New System.Windows.Forms.Button
        Me.BtnAlim = New System.Windows.Forms.Button
        Me.BtnCons = New System.Windows.Forms.Button
        Me.BtnInvent = New System.Windows.Forms.Button
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.Button1 = New System.Windows.Forms.Button
        Me.PB = New System.Windows.Forms.PictureBox
        Me.BtnFus = New System.Windows.Forms.Button
        Me.BtnRetour = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.BtnAsso = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'BtnPal
        '
        Me.BtnPal.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnPal.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnPal.Location = New System.Drawing.Point(0, 38)
        Me.BtnPal.Name = "BtnPal"
        Me.BtnPal.Size = New System.Drawing.Size(241, 27)
        Me.BtnPal.TabIndex = 0
        Me.BtnPal.Text = "LOCALISATION (F1)"
        '
        'BtnConsom
        '
        Me.BtnConsom.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnConsom.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnConsom.Location = New System.Drawing.Point(0, 104)
        Me.BtnConsom.Name = "BtnConsom"
        Me.BtnConsom.Size = New System.Drawing.Size(241, 27)
        Me.BtnConsom.TabIndex = 2
        Me.BtnConsom.Text = "CONSOMMATION (F3)"
        '
        'BtnSortie
        '
        Me.BtnSortie.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnSortie.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnSortie.Location = New System.Drawing.Point(218, 0)
        Me.BtnSortie.Name = "BtnSortie"
        Me.BtnSortie.Size = New System.Drawing.Size(23, 36)
        Me.BtnSortie.TabIndex = 4
        Me.BtnSortie.Text = "X"
        '
        'BtnAlim
        '
        Me.BtnAlim.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnAlim.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnAlim.Location = New System.Drawing.Point(0, 71)
        Me.BtnAlim.Name = "BtnAlim"
        Me.BtnAlim.Size = New System.Drawing.Size(241, 27)
        Me.BtnAlim.TabIndex = 5
        Me.BtnAlim.Text = "ALIM PROD-PICK (F2)"
        '
        'BtnCons
        '
        Me.BtnCons.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnCons.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnCons.Location = New System.Drawing.Point(0, 137)
        Me.BtnCons.Name = "BtnCons"
        Me.BtnCons.Size = New System.Drawing.Size(241, 27)
        Me.BtnCons.TabIndex = 7
        Me.BtnCons.Text = "CONSO DIRECTE (F4)"
        '
        'BtnInvent
        '
        Me.BtnInvent.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnInvent.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnInvent.Location = New System.Drawing.Point(0, 235)
        Me.BtnInvent.Name = "BtnInvent"
        Me.BtnInvent.Size = New System.Drawing.Size(241, 27)
        Me.BtnInvent.TabIndex = 8
        Me.BtnInvent.Text = "INVENTAIRE (F7)"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(48, 0)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(163, 20)
        Me.ProgressBar1.Visible = False
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.Button1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.Button1.Location = New System.Drawing.Point(0, 0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(24, 36)
        Me.Button1.TabIndex = 9
        Me.Button1.Text = "I"
        '
        'PB
        '
        Me.PB.Image = CType(resources.GetObject("PB.Image"), System.Drawing.Image)
        Me.PB.Location = New System.Drawing.Point(30, 0)
        Me.PB.Name = "PB"
        Me.PB.Size = New System.Drawing.Size(20, 21)
        '
        'BtnFus
        '
        Me.BtnFus.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnFus.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnFus.Location = New System.Drawing.Point(0, 170)
        Me.BtnFus.Name = "BtnFus"
        Me.BtnFus.Size = New System.Drawing.Size(241, 27)
        Me.BtnFus.TabIndex = 12
        Me.BtnFus.Text = "FUSION PALETTES (F5)"
        '
        'BtnRetour
        '
        Me.BtnRetour.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnRetour.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnRetour.Location = New System.Drawing.Point(0, 203)
        Me.BtnRetour.Name = "BtnRetour"
        Me.BtnRetour.Size = New System.Drawing.Size(241, 27)
        Me.BtnRetour.TabIndex = 16
        Me.BtnRetour.Text = "RETOUR DE PROD (F6)"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(95, 26)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(72, 10)
        Me.Button2.TabIndex = 19
        Me.Button2.Text = "Flash"
        Me.Button2.Visible = False
        '
        'BtnAsso
        '
        Me.BtnAsso.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.BtnAsso.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Bold)
        Me.BtnAsso.Location = New System.Drawing.Point(0, 268)
        Me.BtnAsso.Name = "BtnAsso"
        Me.BtnAsso.Size = New System.Drawing.Size(241, 27)
        Me.BtnAsso.TabIndex = 22
        Me.BtnAsso.Text = "ASSOCIER LOT"
        '
        'MainControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.DarkRed
        Me.Controls.Add(Me.BtnAsso)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.BtnRetour)
        Me.Controls.Add(Me.BtnFus)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.PB)
        Me.Controls.Add(Me.BtnInvent)
        Me.Controls.Add(Me.BtnCons)
        Me.Controls.Add(Me.BtnAlim)
        Me.Controls.Add(Me.BtnSortie)
        Me.Controls.Add(Me.BtnConsom)
        Me.Controls.Add(Me.BtnPal)
        Me.Name = "MainControl"
        Me.Size = New System.Drawing.Size(241, 295)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnPal As System.Windows.Forms.Button
    Friend WithEvents BtnConsom As System.Windows.Forms.Button
    Friend WithEvents BtnSortie As System.Windows.Forms.Button
    Friend WithEvents BtnAlim As System.Windows.Forms.Button
    Friend WithEvents BtnCons As System.Windows.Forms.Button
    Friend WithEvents BtnInvent As System.Windows.Forms.Button
    Friend WithEvents PB As System.Windows.Forms.PictureBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents BtnFus As System.Windows.Forms.Button
    Friend WithEvents BtnRetour As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents BtnAsso As System.Windows.Forms.Button

End Class
