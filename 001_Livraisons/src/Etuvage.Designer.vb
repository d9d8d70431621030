<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class Etuvage
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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
        Me.Button1 = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.BtnSech = New System.Windows.Forms.Button
        Me.BtnEtuv = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(0, 0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(72, 20)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Button1"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.Location = New System.Drawing.Point(21, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(198, 159)
        '
        'BtnSech
        '
        Me.BtnSech.BackColor = System.Drawing.Color.DarkRed
        Me.BtnSech.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Bold)
        Me.BtnSech.ForeColor = System.Drawing.Color.White
        Me.BtnSech.Location = New System.Drawing.Point(0, 42)
        Me.BtnSech.Name = "BtnSech"
        Me.BtnSech.Size = New System.Drawing.Size(240, 60)
        Me.BtnSech.TabIndex = 6
        Me.BtnSech.Text = "ETUV/SECHAGE (F1)"
        '
        'BtnEtuv
        '
        Me.BtnEtuv.BackColor = System.Drawing.Color.DarkRed
        Me.BtnEtuv.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Bold)
        Me.BtnEtuv.ForeColor = System.Drawing.Color.White
        Me.BtnEtuv.Location = New System.Drawing.Point(0, 158)
        Me.BtnEtuv.Name = "BtnEtuv"
        Me.BtnEtuv.Size = New System.Drawing.Size(240, 64)
        Me.BtnEtuv.TabIndex = 7
        Me.BtnEtuv.TabStop = False
        Me.BtnEtuv.Text = "ETUVAGE (F4)"
        '
        'Etuvage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.ClientSize = New System.Drawing.Size(240, 270)
        Me.ControlBox = False
        Me.Controls.Add(Me.BtnEtuv)
        Me.Controls.Add(Me.BtnSech)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Etuvage"
        Me.Text = "Input"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents BtnSech As System.Windows.Forms.Button
    Friend WithEvents BtnEtuv As System.Windows.Forms.Button
End Class
